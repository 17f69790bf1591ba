Imports WELLATRO.Express.Pro

''' <summary>
''' GetFullName(customer, firstNameFirst): "First Last" when the Boolean is true, "Last, First"
''' when it is false.
''' </summary>
Public Class GetFullNameFunction
    Inherits FunctionBase

    Public Sub New()
        MyBase.New("GetFullName", 2, 2)
    End Sub

    Public Overrides ReadOnly Property ReturnType() As Type
        Get
            Return GetType(String)
        End Get
    End Property

    ''' <summary>
    ''' Takes a CustomerData and a Boolean; an unknown type (Nothing or Object) passes.
    ''' </summary>
    Public Overrides Function GetInvalidArgument(ByVal types() As Type) As Integer
        If Not Takes(types(0), GetType(CustomerData)) Then Return 0
        If Not Takes(types(1), GetType(Boolean)) Then Return 1
        Return -1
    End Function

    Public Overrides Function Evaluate(ByVal args() As Object) As Object
        Dim customer As CustomerData = DirectCast(args(0), CustomerData)
        If CBool(args(1)) Then
            Return customer.FirstName & " " & customer.LastName
        End If
        Return customer.LastName & ", " & customer.FirstName
    End Function

    Private Shared Function Takes(ByVal type As Type, ByVal expected As Type) As Boolean
        Return type Is Nothing OrElse type Is GetType(Object) OrElse expected.IsAssignableFrom(type)
    End Function
End Class
