using System;
using System.Collections.Generic;

namespace WELLATRO.Express.Pro
{
    /// <summary>
    /// A named value of a declared type that expressions read.
    /// </summary>
    public class Variable
    {
        private string m_sName;
        private Type m_tType;
        private object m_oValue;
        private VariableIndexing m_oIndexing = VariableIndexing.None;
        private List<string> m_aAliases = new List<string>();
        private List<int> m_aIndexes = new List<int>();

        public Variable(string name, Type type)
        {
            m_sName = name;
            m_tType = type;
        }

        public string Name
        {
            get { return m_sName; }
        }

        /// <summary>
        /// The declared type; for an indexed variable, the type of its elements.
        /// </summary>
        public Type Type
        {
            get { return m_tType; }
        }

        /// <summary>
        /// The value; for an indexed variable, a list.
        /// </summary>
        public object Value
        {
            get { return m_oValue; }
            set { m_oValue = value; }
        }

        /// <summary>
        /// Other names the variable is found by.
        /// </summary>
        public List<string> Aliases
        {
            get { return m_aAliases; }
        }

        public VariableIndexing Indexing
        {
            get { return m_oIndexing; }
            set { m_oIndexing = value; }
        }

        /// <summary>
        /// Keeps an index an expression used.
        /// </summary>
        public void AddIndex(int index)
        {
            if (!m_aIndexes.Contains(index))
                m_aIndexes.Add(index);
        }

        /// <summary>
        /// A copy with its own value, aliases and indexes.
        /// </summary>
        public Variable Clone()
        {
            Variable copy = (Variable)MemberwiseClone();
            copy.m_aAliases = new List<string>(m_aAliases);
            copy.m_aIndexes = new List<int>(m_aIndexes);
            return copy;
        }
    }
}
