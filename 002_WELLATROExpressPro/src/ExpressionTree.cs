/*
 * Holds a parsed expression as a postfix item list plus the variables it refers to by index, and
 * type-checks or computes it with a stack walk. Validate walks the list once with static types and
 * positions. Evaluate first stores values into the variables, then Compute walks the list with
 * values. Operands that a short-circuit operation may skip are kept as nested sublists (Expression
 * items); Compute pushes them unevaluated, and Resolve computes them only when the operation asks
 * through Call. Values set by Evaluate stay on the variables after the call.
 */
using System;
using System.Collections;
using System.Collections.Generic;

using WELLATRO.Express.Pro.Exceptions;

namespace WELLATRO.Express.Pro
{
    /// <summary>
    /// A parsed expression: its postfix list and its copy of the parser's variables.
    /// </summary>
    public class ExpressionTree
    {
        private ExpressionVariablesCollection m_cVariables;
        /// <summary>
        /// Postfix order: operands come before the function or operator that consumes them; an
        /// Expression item holds a nested list of the same form.
        /// </summary>
        internal ArrayList m_aPolscaFormula;

        /// <summary>
        /// The operands of a short-circuit function or operator, computed only when asked for.
        /// </summary>
        private class PendingExpression
        {
            /// <summary>
            /// The nested postfix list, computed by Resolve only when the consuming operation asks
            /// for it.
            /// </summary>
            public ArrayList expr;
        }

        internal ExpressionTree(ExpressionVariablesCollection variables, ArrayList polscaFormula)
        {
            m_cVariables = variables;
            m_aPolscaFormula = polscaFormula;
        }

        /// <summary>
        /// Checks every argument's static type against what its function or operator takes.
        /// </summary>
        /// <param name="nPosition">Character position of the first argument refused.</param>
        /// <param name="nArgument">Zero-based index of that argument.</param>
        internal bool Validate(out int nPosition, out int nArgument)
        {
            // Parallel stacks: each slot holds the static type of one pending operand and the
            // character position where that operand starts; a null type is unknown.
            List<Type> types = new List<Type>();
            List<int> positions = new List<int>();
            foreach (ItemInfo item in m_aPolscaFormula)
            {
                Type type = null;
                int position = item.position;
                switch (item.type)
                {
                    case ItemType.Literal:
                        type = item.itemValue.GetType();
                        break;
                    case ItemType.Constant:
                        object value = ((ConstantBase)item.itemValue).Value;
                        // A constant whose value is null has no type, so it counts as unknown.
                        type = value == null ? null : value.GetType();
                        break;
                    case ItemType.Variable:
                        // A variable is typed by its declared Type, not by any value it holds now.
                        type = m_cVariables[item.index].Type;
                        break;
                    case ItemType.Function:
                    case ItemType.Operator:
                        int count = GetArgumentsCount(item);
                        int first = types.Count - count;
                        OperationBase operation = (OperationBase)item.itemValue;
                        // Only the top count types are the operation's arguments, left to right.
                        // E.g. with stack [Int32 at 0, String at 4] under a binary operator, first
                        // = 0; if the operator refuses index 1, Validate returns position 4 and
                        // argument 1.
                        int invalid = operation.GetInvalidArgument(types.GetRange(first, count).ToArray());
                        if (invalid >= 0)
                        {
                            nPosition = positions[first + invalid];
                            nArgument = invalid;
                            return false;
                        }
                        // A binary operator's result starts where its left operand does.
                        if (item.type == ItemType.Operator && count > 1)
                            position = positions[first];
                        types.RemoveRange(first, count);
                        positions.RemoveRange(first, count);
                        // The operands are replaced by one slot holding the result type; a null
                        // ReturnType leaves that result unknown for later checks.
                        type = operation.ReturnType;
                        break;
                }
                // An Expression item matches no case above, so it enters as one operand of unknown
                // (null) type at its own position.
                types.Add(type);
                positions.Add(position);
            }
            nPosition = -1;
            nArgument = -1;
            return true;
        }

        /// <summary>
        /// Evaluates with one value per parser variable, by position.
        /// </summary>
        public object Evaluate(object[] values)
        {
            // Values go to variables by index; extra values are ignored, and variables beyond
            // values.Length keep the value from an earlier call.
            for (int i = 0; i < values.Length && i < m_cVariables.Count; i++)
                m_cVariables[i].Value = values[i];
            return Compute(m_aPolscaFormula);
        }

        /// <summary>
        /// Evaluates with the values set on the given variables, found by name.
        /// </summary>
        public object Evaluate(VariableValuesCollection values)
        {
            for (int i = 0; i < values.Count; i++)
            {
                // Search matches a name or an alias case-insensitively; names this tree does not
                // know are skipped without error.
                int index = m_cVariables.Search(values[i].Name);
                if (index > -1)
                    m_cVariables[index].Value = values[i].Value;
            }
            return Compute(m_aPolscaFormula);
        }

        /// <summary>
        /// Gives the variables the expression uses, each once, in the order they first appear.
        /// </summary>
        public VariableValuesCollection GetUsedVariables()
        {
            ArrayList used = new ArrayList();
            // The recursion into Expression sublists is needed because short-circuit operands keep
            // their variables there; the Contains check keeps each variable object once.
            CollectVariables(m_aPolscaFormula, used);
            return new VariableValuesCollection(used);
        }

        private void CollectVariables(ArrayList list, ArrayList used)
        {
            foreach (ItemInfo item in list)
            {
                if (item.type == ItemType.Expression)
                    CollectVariables((ArrayList)item.itemValue, used);
                else if (item.type == ItemType.Variable && !used.Contains(m_cVariables[item.index]))
                    used.Add(m_cVariables[item.index]);
            }
        }

        private static int GetArgumentsCount(ItemInfo item)
        {
            if (item.type == ItemType.Function)
                return item.paramCount;
            // An operator takes its fixed operand count, while a function takes the count recorded
            // for it at parse time, since it may accept a range.
            return item.GetOperator().OperandsSupported;
        }

        /// <summary>
        /// Computes a collapsed postfix list. An Expression item stays pending until the
        /// short-circuit function or operator it belongs to asks for it.
        /// </summary>
        private object Compute(ArrayList list)
        {
            ArrayList stack = new ArrayList();
            foreach (ItemInfo item in list)
            {
                switch (item.type)
                {
                    case ItemType.Literal:
                        stack.Add(item.itemValue);
                        break;
                    case ItemType.Constant:
                        stack.Add(((ConstantBase)item.itemValue).Value);
                        break;
                    case ItemType.Variable:
                        stack.Add(ReadVariable(item));
                        break;
                    case ItemType.Expression:
                        // Not computed here: the consuming operation decides through Call whether
                        // this operand is ever computed.
                        PendingExpression pending = new PendingExpression();
                        pending.expr = (ArrayList)item.itemValue;
                        stack.Add(pending);
                        break;
                    case ItemType.Function:
                    case ItemType.Operator:
                        int count = GetArgumentsCount(item);
                        int first = stack.Count - count;
                        // GetRange keeps the arguments in left-to-right order, e.g. for stack [a,
                        // b, c] and count 2, args is [b, c] and the stack becomes [a, result].
                        object[] args = stack.GetRange(first, count).ToArray();
                        stack.RemoveRange(first, count);
                        stack.Add(Call((OperationBase)item.itemValue, args));
                        break;
                }
            }
            // The last slot holds the result; it is resolved in case the whole list ends in a
            // pending expression.
            return Resolve(stack[stack.Count - 1]);
        }

        private object Resolve(object value)
        {
            PendingExpression pending = value as PendingExpression;
            // Resolving may recurse, since the nested list can itself hold pending items.
            return pending == null ? value : Compute(pending.expr);
        }

        private object Call(OperationBase operation, object[] args)
        {
            try
            {
                if (operation.IsShortCircuitSupported)
                {
                    Func<object>[] lazyArgs = new Func<object>[args.Length];
                    for (int i = 0; i < args.Length; i++)
                    {
                        object arg = args[i];
                        // Copying args[i] into a per-iteration local gives each delegate its own
                        // argument. Capturing i instead would make every delegate read index
                        // args.Length after the loop ends.
                        lazyArgs[i] = delegate { return Resolve(arg); };
                    }
                    return operation.EvaluateShortCircuit(lazyArgs);
                }
                // An operation without short-circuit support receives plain values, with every
                // pending operand computed first.
                for (int i = 0; i < args.Length; i++)
                    args[i] = Resolve(args[i]);
                return operation.Evaluate(args);
            }
            catch (EvaluateException)
            {
                // An EvaluateException from a nested Call or ReadVariable already carries its
                // message; rethrowing it keeps it from being wrapped a second time.
                throw;
            }
            catch (Exception ex)
            {
                // Any other failure, such as an invalid cast inside an operation, is reported as
                // "Name failed: message" with the cause kept as InnerException.
                throw new EvaluateException(operation.Name + " failed: " + ex.Message, ex);
            }
        }

        /// <summary>
        /// Reads a variable, or the element an indexed one names, as its declared type.
        /// </summary>
        private object ReadVariable(ItemInfo item)
        {
            Variable variable = m_cVariables[item.index];
            try
            {
                object value = variable.Value;
                // An indexed variable holds an IList, and item.indexValue picks the element fixed
                // at parse time. A value that is not a list, or an index out of range, fails here
                // and is wrapped below.
                if (variable.Indexing != VariableIndexing.None)
                    value = ((IList)value)[item.indexValue];
                // Null, DBNull, values already of the declared type, and any value of an untyped
                // variable are returned unchanged.
                if (value == null || value is DBNull || variable.Type == null || variable.Type.IsInstanceOfType(value))
                    return value;
                // Any other value is converted, e.g. declared Int32 with value "12" gives 12,
                // while "x" fails and becomes an EvaluateException naming the variable.
                return Convert.ChangeType(value, variable.Type);
            }
            catch (Exception ex)
            {
                throw new EvaluateException("The value of " + variable.Name + " can't be read as " + variable.Type + ": " + ex.Message, ex);
            }
        }
    }
}
