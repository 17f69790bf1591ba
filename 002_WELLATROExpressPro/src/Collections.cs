using System;
using System.Collections;

namespace WELLATRO.Express.Pro
{
    /// <summary>
    /// Items found by name, case-insensitively.
    /// </summary>
    public abstract class NamedCollection<T>
    {
        /// <summary>
        /// Raised with the new name before an item is added; an exception from it stops the add.
        /// </summary>
        public delegate void AddEventHandler(string name);

        private ArrayList m_aItems = new ArrayList();

        protected NamedCollection()
        {
        }

        protected NamedCollection(ICollection items)
        {
            m_aItems.AddRange(items);
        }

        public int Count
        {
            get { return m_aItems.Count; }
        }

        public T this[int index]
        {
            get { return (T)m_aItems[index]; }
        }

        /// <summary>
        /// Gives the index of the item with this name, or -1.
        /// </summary>
        public int Search(string name)
        {
            for (int i = 0; i < m_aItems.Count; i++)
            {
                if (Matches((T)m_aItems[i], name))
                    return i;
            }
            return -1;
        }

        protected abstract string GetName(T item);

        protected virtual bool Matches(T item, string name)
        {
            return string.Compare(GetName(item), name, true) == 0;
        }

        protected void AddItem(T item, AddEventHandler handler)
        {
            if (handler != null)
                handler(GetName(item));
            m_aItems.Add(item);
        }
    }

    public class FunctionsCollection : NamedCollection<FunctionBase>
    {
        public event AddEventHandler FunctionAdd;

        public void Add(FunctionBase function)
        {
            AddItem(function, FunctionAdd);
        }

        protected override string GetName(FunctionBase item)
        {
            return item.Name;
        }
    }

    public class ConstantsCollection : NamedCollection<ConstantBase>
    {
        public event AddEventHandler ConstantAdd;

        public void Add(ConstantBase constant)
        {
            AddItem(constant, ConstantAdd);
        }

        protected override string GetName(ConstantBase item)
        {
            return item.Name;
        }
    }

    public class OperatorsCollection : NamedCollection<OperatorBase>
    {
        public event AddEventHandler OperatorAdd;

        public OperatorsCollection(ArrayList operators)
            : base(operators)
        {
        }

        public void Add(OperatorBase op)
        {
            AddItem(op, OperatorAdd);
        }

        /// <summary>
        /// Gives the priority of the operator of this type, or 0 when there is none.
        /// </summary>
        public int GetPriority(Type operatorType)
        {
            for (int i = 0; i < Count; i++)
            {
                if (this[i].GetType() == operatorType)
                    return this[i].Priority;
            }
            return 0;
        }

        protected override string GetName(OperatorBase item)
        {
            return item.Name;
        }
    }

    /// <summary>
    /// Variables found by name or alias; an expression tree's copy of the parser's variables.
    /// </summary>
    public class ExpressionVariablesCollection : NamedCollection<Variable>
    {
        public ExpressionVariablesCollection(ArrayList variables)
            : base(variables)
        {
        }

        protected override string GetName(Variable item)
        {
            return item.Name;
        }

        protected override bool Matches(Variable item, string name)
        {
            if (base.Matches(item, name))
                return true;
            foreach (string alias in item.Aliases)
            {
                if (string.Compare(alias, name, true) == 0)
                    return true;
            }
            return false;
        }
    }

    /// <summary>
    /// The variables an expression uses, whose values are set before it is evaluated.
    /// </summary>
    public class VariableValuesCollection : ExpressionVariablesCollection
    {
        public VariableValuesCollection(ArrayList variables)
            : base(variables)
        {
        }
    }

    /// <summary>
    /// The parser's variables.
    /// </summary>
    public class VariablesCollection : ExpressionVariablesCollection
    {
        public delegate void ChangedEventHandler();

        public event AddEventHandler VariableAdd;
        public event ChangedEventHandler Changed;

        public VariablesCollection()
            : base(new ArrayList())
        {
        }

        public void Add(Variable variable)
        {
            AddItem(variable, VariableAdd);
            if (Changed != null)
                Changed();
        }
    }
}
