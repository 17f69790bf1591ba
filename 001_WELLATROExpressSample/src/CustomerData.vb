''' <summary>
''' A customer's first and last name, the type of variable x5.
''' </summary>
Public Class CustomerData
    Private m_sFirstName As String
    Private m_sLastName As String

    Public Sub New(ByVal firstName As String, ByVal lastName As String)
        m_sFirstName = firstName
        m_sLastName = lastName
    End Sub

    Public ReadOnly Property FirstName() As String
        Get
            Return m_sFirstName
        End Get
    End Property

    Public ReadOnly Property LastName() As String
        Get
            Return m_sLastName
        End Get
    End Property
End Class
