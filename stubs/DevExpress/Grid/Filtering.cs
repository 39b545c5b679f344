// Stand-in for DevExpress.Data / DevExpress.Data.Filtering: a parser and evaluator for the criteria language the program writes.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace DevExpress.Data
{
    public enum CacheRowValuesMode { CacheAll, Disabled }
    public enum UnboundColumnType { Bound, Integer, Decimal, DateTime, String, Boolean, Object }
    public enum CollectionChangeAction { Add, Remove, Refresh }

    public class SelectionChangedEventArgs : EventArgs
    {
        public SelectionChangedEventArgs() : this(CollectionChangeAction.Refresh, -1) { }
        public SelectionChangedEventArgs(CollectionChangeAction action, int controllerRow) { Action = action; ControllerRow = controllerRow; }
        public CollectionChangeAction Action { get; }
        public int ControllerRow { get; }
    }
    public delegate void SelectionChangedEventHandler(object sender, SelectionChangedEventArgs e);
}

namespace DevExpress.Data.Filtering
{
    public enum FilterCondition { Default, Contains, StartsWith, Like, Equals }
    public enum FindPanelParserKind { Default, And, Or, Exact, Mixed }
    public enum FunctionCategory { DateTime, Logical, Math, Text, All }

    public interface ICustomFunctionOperator
    {
        string Name { get; }
        object Evaluate(params object[] operands);
        Type ResultType(params Type[] operands);
    }
    public interface ICustomFunctionOperatorBrowsable : ICustomFunctionOperator
    {
        FunctionCategory Category { get; }
        string Description { get; }
        bool IsValidOperandCount(int count);
        bool IsValidOperandType(int operandIndex, int operandCount, Type type);
        int MaxOperandCount { get; }
        int MinOperandCount { get; }
    }
    public interface ICustomFunctionOperatorFormattable : ICustomFunctionOperator
    {
        string Format(Type providerType, params string[] operands);
    }

    public class CriteriaParserException : Exception
    {
        public CriteriaParserException(string message) : base(message) { }
    }

    /// <summary>A parsed criteria expression. Parse turns text into a tree; Evaluate runs it over one row.</summary>
    public abstract class CriteriaOperator
    {
        private static readonly Dictionary<string, ICustomFunctionOperator> s_custom = new Dictionary<string, ICustomFunctionOperator>(StringComparer.OrdinalIgnoreCase);

        public static CriteriaOperator Parse(string criteria, params object[] parameters)
        {
            if (string.IsNullOrWhiteSpace(criteria)) return null;
            return new CriteriaParser(criteria, parameters).ParseAll();
        }
        public static bool TryParse(string criteria, out CriteriaOperator result)
        {
            try { result = Parse(criteria); return true; } catch (CriteriaParserException) { result = null; return false; }
        }
        public static string ToString(CriteriaOperator op) => op?.ToString() ?? "";

        public static void RegisterCustomFunction(ICustomFunctionOperator customFunction)
        {
            if (customFunction == null) throw new ArgumentNullException(nameof(customFunction));
            lock (s_custom) s_custom[customFunction.Name] = customFunction;
        }
        public static void RegisterCustomFunctions(IEnumerable<ICustomFunctionOperator> functions) { foreach (var f in functions) RegisterCustomFunction(f); }
        public static bool UnregisterCustomFunction(string name) { lock (s_custom) return s_custom.Remove(name); }
        public static bool UnregisterCustomFunction(ICustomFunctionOperator f) => f != null && UnregisterCustomFunction(f.Name);
        public static ICustomFunctionOperator GetCustomFunction(string name) { lock (s_custom) return s_custom.TryGetValue(name ?? "", out var f) ? f : null; }
        public static ICustomFunctionOperator[] GetCustomFunctions() { lock (s_custom) return s_custom.Values.ToArray(); }

        public static CriteriaOperator And(params CriteriaOperator[] operands) => GroupOperator.Combine(GroupOperatorType.And, operands);
        public static CriteriaOperator Or(params CriteriaOperator[] operands) => GroupOperator.Combine(GroupOperatorType.Or, operands);

        /// <summary>Value of this expression for one row; <paramref name="getValue"/> gives a column's value by name.</summary>
        public object Evaluate(Func<string, object> getValue, bool caseSensitive = false) => Eval(new EvalContext(getValue, caseSensitive));
        /// <summary>True when this filter accepts the row (null and non-boolean results reject it).</summary>
        public bool Fit(Func<string, object> getValue, bool caseSensitive = false) => Evaluate(getValue, caseSensitive) is bool b && b;

        internal abstract object Eval(EvalContext ctx);
        internal abstract void Write(StringBuilder sb);
        /// <summary>Property names this expression reads.</summary>
        public IEnumerable<string> GetPropertyNames() { var l = new List<string>(); Collect(l); return l.Distinct(StringComparer.OrdinalIgnoreCase); }
        internal virtual void Collect(List<string> names) { }
        public override string ToString() { var sb = new StringBuilder(); Write(sb); return sb.ToString(); }
    }

    internal sealed class EvalContext
    {
        public EvalContext(Func<string, object> getValue, bool caseSensitive) { GetValue = getValue; CaseSensitive = caseSensitive; }
        public Func<string, object> GetValue { get; }
        public bool CaseSensitive { get; }
        public StringComparison Comparison => CaseSensitive ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase;
    }

    public class OperandProperty : CriteriaOperator
    {
        public OperandProperty() { }
        public OperandProperty(string propertyName) { PropertyName = propertyName; }
        public string PropertyName { get; set; }
        internal override object Eval(EvalContext ctx) => Criteria.Norm(ctx.GetValue?.Invoke(PropertyName));
        internal override void Write(StringBuilder sb) => sb.Append('[').Append((PropertyName ?? "").Replace("]", "\\]")).Append(']');
        internal override void Collect(List<string> names) => names.Add(PropertyName);
    }

    public class OperandValue : CriteriaOperator
    {
        public OperandValue() { }
        public OperandValue(object value) { Value = value; }
        public object Value { get; set; }
        internal override object Eval(EvalContext ctx) => Criteria.Norm(Value);
        internal override void Write(StringBuilder sb) => sb.Append(Criteria.FormatLiteral(Value));
    }
    public class ConstantValue : OperandValue { public ConstantValue() { } public ConstantValue(object value) : base(value) { } }

    public enum BinaryOperatorType { Equal, NotEqual, Greater, Less, LessOrEqual, GreaterOrEqual, Like, BitwiseAnd, BitwiseOr, BitwiseXor, Divide, Modulo, Multiply, Plus, Minus }

    public class BinaryOperator : CriteriaOperator
    {
        public BinaryOperator() { }
        public BinaryOperator(CriteriaOperator left, CriteriaOperator right, BinaryOperatorType type) { LeftOperand = left; RightOperand = right; OperatorType = type; }
        public BinaryOperator(string propertyName, object value, BinaryOperatorType type = BinaryOperatorType.Equal) : this(new OperandProperty(propertyName), new OperandValue(value), type) { }
        public CriteriaOperator LeftOperand { get; set; }
        public CriteriaOperator RightOperand { get; set; }
        public BinaryOperatorType OperatorType { get; set; }

        internal override object Eval(EvalContext ctx)
        {
            object l = LeftOperand?.Eval(ctx), r = RightOperand?.Eval(ctx);
            switch (OperatorType)
            {
                case BinaryOperatorType.Equal: return Criteria.AreEqual(l, r, ctx);
                case BinaryOperatorType.NotEqual: return !Criteria.AreEqual(l, r, ctx);
                case BinaryOperatorType.Greater: return Criteria.CompareOrNull(l, r, ctx, c => c > 0);
                case BinaryOperatorType.Less: return Criteria.CompareOrNull(l, r, ctx, c => c < 0);
                case BinaryOperatorType.GreaterOrEqual: return Criteria.CompareOrNull(l, r, ctx, c => c >= 0);
                case BinaryOperatorType.LessOrEqual: return Criteria.CompareOrNull(l, r, ctx, c => c <= 0);
                case BinaryOperatorType.Like: return l != null && r != null && Criteria.Like(Criteria.Str(l), Criteria.Str(r), ctx.CaseSensitive);
                default: return Criteria.Arith(OperatorType, l, r);
            }
        }
        internal override void Write(StringBuilder sb)
        {
            // Every binary operator is written inside its own parentheses, and GroupOperator also
            // wraps its whole group. So Parse("[A] = 1 And [B] = 2").ToString() gives "(([A] = 1)
            // And ([B] = 2))" here, while DevExpress gives "[A] = 1 And [B] = 2" and adds
            // parentheses only where precedence needs them.
            sb.Append('('); LeftOperand?.Write(sb); sb.Append(' ').Append(Criteria.OpText(OperatorType)).Append(' '); RightOperand?.Write(sb); sb.Append(')');
        }
        internal override void Collect(List<string> names) { LeftOperand?.Collect(names); RightOperand?.Collect(names); }
    }

    public enum GroupOperatorType { And, Or }

    public class GroupOperator : CriteriaOperator
    {
        public GroupOperator() { }
        public GroupOperator(GroupOperatorType type, params CriteriaOperator[] operands) { OperatorType = type; Operands.AddRange(operands.Where(o => o != null)); }
        public GroupOperator(GroupOperatorType type, IEnumerable<CriteriaOperator> operands) : this(type, operands.ToArray()) { }
        public GroupOperatorType OperatorType { get; set; }
        public List<CriteriaOperator> Operands { get; } = new List<CriteriaOperator>();

        public static CriteriaOperator Combine(GroupOperatorType type, params CriteriaOperator[] operands)
        {
            var ops = (operands ?? new CriteriaOperator[0]).Where(o => o != null).ToArray();
            if (ops.Length == 0) return null;
            if (ops.Length == 1) return ops[0];
            return new GroupOperator(type, ops);
        }
        internal override object Eval(EvalContext ctx)
        {
            bool isAnd = OperatorType == GroupOperatorType.And;
            bool sawNull = false;
            foreach (var op in Operands)
            {
                var v = op.Eval(ctx);
                if (v == null) { sawNull = true; continue; }
                bool b = Criteria.ToBool(v);
                if (isAnd && !b) return false;
                if (!isAnd && b) return true;
            }
            if (sawNull) return isAnd ? (object)false : false;
            return isAnd;
        }
        internal override void Write(StringBuilder sb)
        {
            sb.Append('(');
            for (int i = 0; i < Operands.Count; i++)
            {
                if (i > 0) sb.Append(OperatorType == GroupOperatorType.And ? " And " : " Or ");
                Operands[i].Write(sb);
            }
            sb.Append(')');
        }
        internal override void Collect(List<string> names) { foreach (var o in Operands) o.Collect(names); }
    }

    public enum UnaryOperatorType { BitwiseNot, Plus, Minus, Not, IsNull }

    public class UnaryOperator : CriteriaOperator
    {
        public UnaryOperator() { }
        public UnaryOperator(UnaryOperatorType type, CriteriaOperator operand) { OperatorType = type; Operand = operand; }
        public UnaryOperator(UnaryOperatorType type, string propertyName) : this(type, new OperandProperty(propertyName)) { }
        public UnaryOperatorType OperatorType { get; set; }
        public CriteriaOperator Operand { get; set; }
        internal override object Eval(EvalContext ctx)
        {
            var v = Operand?.Eval(ctx);
            switch (OperatorType)
            {
                case UnaryOperatorType.IsNull: return v == null;
                case UnaryOperatorType.Not: return v == null ? null : (object)!Criteria.ToBool(v);
                case UnaryOperatorType.Minus: return v == null ? null : Criteria.Arith(BinaryOperatorType.Minus, 0, v);
                case UnaryOperatorType.Plus: return v;
                default: return v == null ? null : (object)~Convert.ToInt64(v, CultureInfo.InvariantCulture);
            }
        }
        internal override void Write(StringBuilder sb)
        {
            switch (OperatorType)
            {
                case UnaryOperatorType.IsNull: Operand?.Write(sb); sb.Append(" Is Null"); break;
                case UnaryOperatorType.Not: sb.Append("Not "); Operand?.Write(sb); break;
                case UnaryOperatorType.Minus: sb.Append('-'); Operand?.Write(sb); break;
                case UnaryOperatorType.Plus: sb.Append('+'); Operand?.Write(sb); break;
                default: sb.Append('~'); Operand?.Write(sb); break;
            }
        }
        internal override void Collect(List<string> names) => Operand?.Collect(names);
    }

    public class InOperator : CriteriaOperator
    {
        public InOperator() { }
        public InOperator(CriteriaOperator left, IEnumerable<CriteriaOperator> operands) { LeftOperand = left; Operands.AddRange(operands); }
        public InOperator(string propertyName, System.Collections.IEnumerable values) { LeftOperand = new OperandProperty(propertyName); foreach (var v in values) Operands.Add(new OperandValue(v)); }
        public CriteriaOperator LeftOperand { get; set; }
        public List<CriteriaOperator> Operands { get; } = new List<CriteriaOperator>();
        internal override object Eval(EvalContext ctx)
        {
            var l = LeftOperand?.Eval(ctx);
            foreach (var o in Operands) if (Criteria.AreEqual(l, o.Eval(ctx), ctx)) return true;
            return false;
        }
        internal override void Write(StringBuilder sb)
        {
            LeftOperand?.Write(sb); sb.Append(" In (");
            for (int i = 0; i < Operands.Count; i++) { if (i > 0) sb.Append(", "); Operands[i].Write(sb); }
            sb.Append(')');
        }
        internal override void Collect(List<string> names) { LeftOperand?.Collect(names); foreach (var o in Operands) o.Collect(names); }
    }

    public class BetweenOperator : CriteriaOperator
    {
        public BetweenOperator() { }
        public BetweenOperator(CriteriaOperator test, CriteriaOperator begin, CriteriaOperator end) { TestExpression = test; BeginExpression = begin; EndExpression = end; }
        public BetweenOperator(string propertyName, object begin, object end) : this(new OperandProperty(propertyName), new OperandValue(begin), new OperandValue(end)) { }
        public CriteriaOperator TestExpression { get; set; }
        public CriteriaOperator BeginExpression { get; set; }
        public CriteriaOperator EndExpression { get; set; }
        internal override object Eval(EvalContext ctx)
        {
            var v = TestExpression?.Eval(ctx);
            var b = BeginExpression?.Eval(ctx);
            var e = EndExpression?.Eval(ctx);
            if (v == null || b == null || e == null) return false;
            return Criteria.Compare(v, b, ctx) >= 0 && Criteria.Compare(v, e, ctx) <= 0;
        }
        internal override void Write(StringBuilder sb)
        {
            TestExpression?.Write(sb); sb.Append(" Between("); BeginExpression?.Write(sb); sb.Append(", "); EndExpression?.Write(sb); sb.Append(')');
        }
        internal override void Collect(List<string> names) { TestExpression?.Collect(names); BeginExpression?.Collect(names); EndExpression?.Collect(names); }
    }

    /// <summary>
    /// These are the only built-in names here, and DevExpress has more, such as IsThisMonth or
    /// IsOutlookIntervalToday. ParseFunction turns such a name into a custom function call, which
    /// throws "Unknown function" when evaluated unless a custom function of that name is
    /// registered.
    /// </summary>
    public enum FunctionOperatorType
    {
        None, Custom, CustomNonDeterministic, Iif, IsNull, IsNullOrEmpty, Trim, Len, Substring, Upper, Lower, Concat, Ascii, Char, ToStr, Replace, Reverse, Insert,
        CharIndex, Remove, Abs, Sqrt, Cos, Sin, Atn, Exp, Log, Log10, Rnd, Tan, Power, Sign, Round, Ceiling, Floor, Max, Min, ToInt, ToLong, ToFloat, ToDouble, ToDecimal,
        LocalDateTimeNow, LocalDateTimeToday, Now, Today, UtcNow, GetDate, GetYear, GetMonth, GetDay, GetHour, GetMinute, GetSecond, GetMilliSecond, GetDayOfWeek, GetDayOfYear, GetTimeOfDay,
        AddDays, AddHours, AddMinutes, AddSeconds, AddMilliSeconds, AddMonths, AddYears, AddTicks, AddTimeSpan,
        DateDiffDay, DateDiffHour, DateDiffMinute, DateDiffSecond, DateDiffMilliSecond, DateDiffMonth, DateDiffYear, DateDiffTick,
        StartsWith, EndsWith, Contains, PadLeft, PadRight
    }

    public class FunctionOperator : CriteriaOperator
    {
        public FunctionOperator() { }
        public FunctionOperator(FunctionOperatorType type, params CriteriaOperator[] operands) { OperatorType = type; Operands.AddRange(operands); }
        public FunctionOperator(string customFunctionName, params CriteriaOperator[] operands)
        {
            OperatorType = FunctionOperatorType.Custom;
            Operands.Add(new OperandValue(customFunctionName));
            Operands.AddRange(operands);
        }
        public FunctionOperatorType OperatorType { get; set; }
        public List<CriteriaOperator> Operands { get; } = new List<CriteriaOperator>();

        internal override object Eval(EvalContext ctx)
        {
            if (OperatorType == FunctionOperatorType.Iif)
            {
                // Iif(cond1, value1, cond2, value2, ..., else): only the taken branch is evaluated.
                int i = 0;
                for (; i + 1 < Operands.Count; i += 2)
                    if (Criteria.ToBool(Operands[i].Eval(ctx))) return Operands[i + 1].Eval(ctx);
                return i < Operands.Count ? Operands[i].Eval(ctx) : null;
            }
            if (OperatorType == FunctionOperatorType.Custom || OperatorType == FunctionOperatorType.CustomNonDeterministic)
            {
                string name = Criteria.Str(Operands.Count > 0 ? Operands[0].Eval(ctx) : null);
                var fn = GetCustomFunction(name) ?? throw new InvalidOperationException("Unknown function: " + name);
                return fn.Evaluate(Operands.Skip(1).Select(o => o.Eval(ctx)).ToArray());
            }
            var a = Operands.Select(o => o.Eval(ctx)).ToArray();
            return CriteriaFunctions.Call(OperatorType, a, ctx);
        }
        internal override void Write(StringBuilder sb)
        {
            int skip = 0;
            if (OperatorType == FunctionOperatorType.Custom || OperatorType == FunctionOperatorType.CustomNonDeterministic)
            {
                sb.Append((Operands.FirstOrDefault() as OperandValue)?.Value); skip = 1;
            }
            else sb.Append(OperatorType);
            sb.Append('(');
            for (int i = skip; i < Operands.Count; i++) { if (i > skip) sb.Append(", "); Operands[i].Write(sb); }
            sb.Append(')');
        }
        internal override void Collect(List<string> names) { foreach (var o in Operands) o.Collect(names); }
    }

    /// <summary>Value rules shared by the operators: conversion, comparison, arithmetic, formatting.</summary>
    internal static class Criteria
    {
        public static object Norm(object v) => v is DBNull ? null : v;
        public static string Str(object v) => v == null ? null : Convert.ToString(v, CultureInfo.InvariantCulture);

        public static bool ToBool(object v)
        {
            if (v == null) return false;
            if (v is bool b) return b;
            if (v is string s) return bool.TryParse(s, out var r) ? r : s.Length > 0;
            if (IsNumeric(v)) return Convert.ToDouble(v, CultureInfo.InvariantCulture) != 0;
            return true;
        }

        public static bool IsNumeric(object v) =>
            v is byte || v is sbyte || v is short || v is ushort || v is int || v is uint || v is long || v is ulong || v is float || v is double || v is decimal;
        static bool IsIntegral(object v) => v is byte || v is sbyte || v is short || v is ushort || v is int || v is uint || v is long || v is ulong;

        /// <summary>Brings two values to a common type where one is a string and the other is not.</summary>
        static void Coerce(ref object l, ref object r)
        {
            if (l == null || r == null || l.GetType() == r.GetType()) return;
            if (l is string ls && !(r is string)) l = ConvertString(ls, r) ?? l;
            else if (r is string rs && !(l is string)) r = ConvertString(rs, l) ?? r;
            if (l is Enum && !(r is Enum)) l = IsNumeric(r) ? (object)Convert.ToInt64(l) : l.ToString();
            if (r is Enum && !(l is Enum)) r = IsNumeric(l) ? (object)Convert.ToInt64(r) : r.ToString();
            if (l is char lc && r is string) l = lc.ToString();
            if (r is char rc && l is string) r = rc.ToString();
        }
        static object ConvertString(string s, object like)
        {
            var inv = CultureInfo.InvariantCulture;
            if (IsNumeric(like)) { if (decimal.TryParse(s, NumberStyles.Float, inv, out var d)) return d; if (double.TryParse(s, NumberStyles.Float, inv, out var db)) return db; return null; }
            if (like is DateTime) { if (DateTime.TryParse(s, inv, DateTimeStyles.None, out var dt) || DateTime.TryParse(s, CultureInfo.CurrentCulture, DateTimeStyles.None, out dt)) return dt; return null; }
            if (like is DateTimeOffset) { if (DateTimeOffset.TryParse(s, inv, DateTimeStyles.None, out var dto)) return dto; return null; }
            if (like is bool) { if (bool.TryParse(s, out var b)) return b; return null; }
            if (like is Guid) { if (Guid.TryParse(s, out var g)) return g; return null; }
            if (like is TimeSpan) { if (TimeSpan.TryParse(s, inv, out var ts)) return ts; return null; }
            return null;
        }

        public static int Compare(object l, object r, EvalContext ctx)
        {
            Coerce(ref l, ref r);
            if (IsNumeric(l) && IsNumeric(r))
            {
                if (l is double || l is float || r is double || r is float) return Convert.ToDouble(l, CultureInfo.InvariantCulture).CompareTo(Convert.ToDouble(r, CultureInfo.InvariantCulture));
                try { return Convert.ToDecimal(l, CultureInfo.InvariantCulture).CompareTo(Convert.ToDecimal(r, CultureInfo.InvariantCulture)); }
                catch (OverflowException) { return Convert.ToDouble(l, CultureInfo.InvariantCulture).CompareTo(Convert.ToDouble(r, CultureInfo.InvariantCulture)); }
            }
            if (l is DateTimeOffset lo && r is DateTime rd) return lo.CompareTo(new DateTimeOffset(rd));
            if (l is DateTime ld && r is DateTimeOffset ro) return new DateTimeOffset(ld).CompareTo(ro);
            if (l is string || r is string) return string.Compare(Convert.ToString(l, CultureInfo.InvariantCulture), Convert.ToString(r, CultureInfo.InvariantCulture), ctx.Comparison);
            if (l is IComparable c && l.GetType() == r.GetType()) return c.CompareTo(r);
            return string.Compare(Convert.ToString(l, CultureInfo.InvariantCulture), Convert.ToString(r, CultureInfo.InvariantCulture), ctx.Comparison);
        }
        public static bool AreEqual(object l, object r, EvalContext ctx)
        {
            if (l == null || r == null) return l == null && r == null;
            try { return Compare(l, r, ctx) == 0; } catch (Exception) { return Equals(l, r); }
        }
        public static object CompareOrNull(object l, object r, EvalContext ctx, Func<int, bool> test)
        {
            if (l == null || r == null) return false;
            return test(Compare(l, r, ctx));
        }

        public static object Arith(BinaryOperatorType op, object l, object r)
        {
            if (l == null || r == null) return null;
            var inv = CultureInfo.InvariantCulture;
            if (op == BinaryOperatorType.Plus && (l is string || r is string)) return Str(l) + Str(r);
            if (l is DateTime dl)
            {
                if (r is TimeSpan ts) return op == BinaryOperatorType.Plus ? dl + ts : op == BinaryOperatorType.Minus ? dl - ts : (object)null;
                if (r is DateTime dr && op == BinaryOperatorType.Minus) return dl - dr;
            }
            if (l is TimeSpan tl && r is TimeSpan tr) return op == BinaryOperatorType.Plus ? tl + tr : op == BinaryOperatorType.Minus ? tl - tr : (object)null;
            if (l is string ls) l = decimal.TryParse(ls, NumberStyles.Float, inv, out var d1) ? d1 : throw new InvalidOperationException("Not a number: " + ls);
            if (r is string rs) r = decimal.TryParse(rs, NumberStyles.Float, inv, out var d2) ? d2 : throw new InvalidOperationException("Not a number: " + rs);
            if (l is bool lb) l = lb ? 1 : 0;
            if (r is bool rb) r = rb ? 1 : 0;
            if (op == BinaryOperatorType.BitwiseAnd || op == BinaryOperatorType.BitwiseOr || op == BinaryOperatorType.BitwiseXor)
            {
                long a = Convert.ToInt64(l, inv), b = Convert.ToInt64(r, inv);
                return op == BinaryOperatorType.BitwiseAnd ? a & b : op == BinaryOperatorType.BitwiseOr ? a | b : a ^ b;
            }
            if (IsIntegral(l) && IsIntegral(r) && op != BinaryOperatorType.Divide)
            {
                long a = Convert.ToInt64(l, inv), b = Convert.ToInt64(r, inv);
                long res;
                switch (op)
                {
                    case BinaryOperatorType.Plus: res = a + b; break;
                    case BinaryOperatorType.Minus: res = a - b; break;
                    case BinaryOperatorType.Multiply: res = a * b; break;
                    default: res = a % b; break;
                }
                if (l is long || r is long || res > int.MaxValue || res < int.MinValue) return res;
                return (int)res;
            }
            if (IsIntegral(l) && IsIntegral(r) && op == BinaryOperatorType.Divide)
            {
                long a = Convert.ToInt64(l, inv), b = Convert.ToInt64(r, inv);
                if (b != 0 && a % b == 0) { long q = a / b; return (l is long || r is long) ? q : (object)(int)q; }
                return (double)a / b;
            }
            if (l is double || l is float || r is double || r is float)
            {
                double a = Convert.ToDouble(l, inv), b = Convert.ToDouble(r, inv);
                switch (op)
                {
                    case BinaryOperatorType.Plus: return a + b;
                    case BinaryOperatorType.Minus: return a - b;
                    case BinaryOperatorType.Multiply: return a * b;
                    case BinaryOperatorType.Divide: return a / b;
                    default: return a % b;
                }
            }
            decimal x = Convert.ToDecimal(l, inv), y = Convert.ToDecimal(r, inv);
            switch (op)
            {
                case BinaryOperatorType.Plus: return x + y;
                case BinaryOperatorType.Minus: return x - y;
                case BinaryOperatorType.Multiply: return x * y;
                case BinaryOperatorType.Divide: return x / y;
                default: return x % y;
            }
        }

        /// <summary>SQL-style pattern: % any run, _ one character, [..] a set.</summary>
        public static bool Like(string value, string pattern, bool caseSensitive)
        {
            var sb = new StringBuilder("^");
            for (int i = 0; i < pattern.Length; i++)
            {
                char c = pattern[i];
                if (c == '%') sb.Append(".*");
                else if (c == '_') sb.Append('.');
                else if (c == '[')
                {
                    int end = pattern.IndexOf(']', i + 1);
                    if (end < 0) { sb.Append("\\["); continue; }
                    string set = pattern.Substring(i + 1, end - i - 1);
                    sb.Append('[').Append(set.StartsWith("^") || set.StartsWith("!") ? "^" + Regex.Escape(set.Substring(1)) : Regex.Escape(set)).Append(']');
                    i = end;
                }
                else sb.Append(Regex.Escape(c.ToString()));
            }
            sb.Append('$');
            return Regex.IsMatch(value, sb.ToString(), RegexOptions.Singleline | (caseSensitive ? RegexOptions.None : RegexOptions.IgnoreCase));
        }

        public static string OpText(BinaryOperatorType t)
        {
            switch (t)
            {
                case BinaryOperatorType.Equal: return "=";
                case BinaryOperatorType.NotEqual: return "<>";
                case BinaryOperatorType.Greater: return ">";
                case BinaryOperatorType.Less: return "<";
                case BinaryOperatorType.LessOrEqual: return "<=";
                case BinaryOperatorType.GreaterOrEqual: return ">=";
                case BinaryOperatorType.Like: return "Like";
                case BinaryOperatorType.BitwiseAnd: return "&";
                case BinaryOperatorType.BitwiseOr: return "|";
                case BinaryOperatorType.BitwiseXor: return "^";
                case BinaryOperatorType.Divide: return "/";
                case BinaryOperatorType.Modulo: return "%";
                case BinaryOperatorType.Multiply: return "*";
                case BinaryOperatorType.Plus: return "+";
                default: return "-";
            }
        }

        public static string FormatLiteral(object v)
        {
            var inv = CultureInfo.InvariantCulture;
            switch (Norm(v))
            {
                case null: return "null";
                case string s: return "'" + s.Replace("'", "''") + "'";
                case char ch: return "'" + (ch == '\'' ? "''" : ch.ToString()) + "'c";
                case bool b: return b ? "True" : "False";
                case DateTime d: return "#" + d.ToString(d.TimeOfDay == TimeSpan.Zero ? "yyyy-MM-dd" : (d.Millisecond != 0 ? "yyyy-MM-dd HH:mm:ss.fff" : "yyyy-MM-dd HH:mm:ss"), inv) + "#";
                case Guid g: return "{" + g + "}";
                case TimeSpan ts: return "#" + ts.ToString("c", inv) + "#";
                case decimal m: return m.ToString(inv) + "m";
                case double db: return db.ToString("R", inv);
                case float f: return f.ToString("R", inv) + "f";
                case long l: return l.ToString(inv) + "L";
                case IFormattable fm: return fm.ToString(null, inv);
                default: return "'" + Convert.ToString(v, inv).Replace("'", "''") + "'";
            }
        }
    }

    /// <summary>The built-in functions of the criteria language.</summary>
    internal static class CriteriaFunctions
    {
        static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
        static double D(object v) => Convert.ToDouble(v, Inv);
        static int I(object v) => Convert.ToInt32(v, Inv);
        static DateTime Dt(object v) => v is DateTimeOffset o ? o.LocalDateTime : Convert.ToDateTime(v, Inv);

        public static object Call(FunctionOperatorType t, object[] a, EvalContext ctx)
        {
            object A(int i) => i < a.Length ? a[i] : null;
            string S(int i) => Criteria.Str(A(i));
            switch (t)
            {
                case FunctionOperatorType.IsNull: return a.Length == 1 ? (object)(A(0) == null) : (A(0) ?? A(1));
                case FunctionOperatorType.IsNullOrEmpty: return A(0) == null || S(0).Length == 0;
                case FunctionOperatorType.Contains: return A(0) != null && A(1) != null && S(0).IndexOf(S(1), ctx.Comparison) >= 0;
                case FunctionOperatorType.StartsWith: return A(0) != null && A(1) != null && S(0).StartsWith(S(1), ctx.Comparison);
                case FunctionOperatorType.EndsWith: return A(0) != null && A(1) != null && S(0).EndsWith(S(1), ctx.Comparison);
                case FunctionOperatorType.Now: case FunctionOperatorType.LocalDateTimeNow: return DateTime.Now;
                case FunctionOperatorType.Today: case FunctionOperatorType.LocalDateTimeToday: return DateTime.Today;
                case FunctionOperatorType.UtcNow: return DateTime.UtcNow;
                case FunctionOperatorType.Rnd: return new Random().NextDouble();
                case FunctionOperatorType.Concat: return string.Concat(a.Select(Criteria.Str));
            }
            if (a.Any(x => x == null)) return null;
            switch (t)
            {
                case FunctionOperatorType.Trim: return S(0).Trim();
                case FunctionOperatorType.Len: return S(0).Length;
                case FunctionOperatorType.Substring: { var s = S(0); int st = Math.Min(Math.Max(I(A(1)), 0), s.Length); return a.Length > 2 ? s.Substring(st, Math.Max(0, Math.Min(I(A(2)), s.Length - st))) : s.Substring(st); }
                case FunctionOperatorType.Upper: return S(0).ToUpper();
                case FunctionOperatorType.Lower: return S(0).ToLower();
                case FunctionOperatorType.Ascii: return S(0).Length > 0 ? (int)S(0)[0] : 0;
                case FunctionOperatorType.Char: return ((char)I(A(0))).ToString();
                case FunctionOperatorType.ToStr: return Convert.ToString(A(0), CultureInfo.CurrentCulture);
                case FunctionOperatorType.Replace: return S(1).Length == 0 ? S(0) : S(0).Replace(S(1), S(2));
                case FunctionOperatorType.Reverse: { var c = S(0).ToCharArray(); Array.Reverse(c); return new string(c); }
                case FunctionOperatorType.Insert: return S(0).Insert(I(A(1)), S(2));
                case FunctionOperatorType.CharIndex: return a.Length > 2 ? S(1).IndexOf(S(0), I(A(2)), StringComparison.Ordinal) : S(1).IndexOf(S(0), StringComparison.Ordinal);
                case FunctionOperatorType.Remove: return a.Length > 2 ? S(0).Remove(I(A(1)), I(A(2))) : S(0).Remove(I(A(1)));
                case FunctionOperatorType.PadLeft: return a.Length > 2 ? S(0).PadLeft(I(A(1)), S(2)[0]) : S(0).PadLeft(I(A(1)));
                case FunctionOperatorType.PadRight: return a.Length > 2 ? S(0).PadRight(I(A(1)), S(2)[0]) : S(0).PadRight(I(A(1)));
                case FunctionOperatorType.Abs: return A(0) is decimal m ? Math.Abs(m) : A(0) is int n ? Math.Abs(n) : A(0) is long l ? Math.Abs(l) : (object)Math.Abs(D(A(0)));
                case FunctionOperatorType.Sqrt: return Math.Sqrt(D(A(0)));
                case FunctionOperatorType.Cos: return Math.Cos(D(A(0)));
                case FunctionOperatorType.Sin: return Math.Sin(D(A(0)));
                case FunctionOperatorType.Tan: return Math.Tan(D(A(0)));
                case FunctionOperatorType.Atn: return Math.Atan(D(A(0)));
                case FunctionOperatorType.Exp: return Math.Exp(D(A(0)));
                case FunctionOperatorType.Log: return a.Length > 1 ? Math.Log(D(A(0)), D(A(1))) : Math.Log(D(A(0)));
                case FunctionOperatorType.Log10: return Math.Log10(D(A(0)));
                case FunctionOperatorType.Power: return Math.Pow(D(A(0)), D(A(1)));
                case FunctionOperatorType.Sign: return Math.Sign(D(A(0)));
                case FunctionOperatorType.Round: return A(0) is decimal rm ? Math.Round(rm, a.Length > 1 ? I(A(1)) : 0) : (object)Math.Round(D(A(0)), a.Length > 1 ? I(A(1)) : 0);
                case FunctionOperatorType.Ceiling: return A(0) is decimal cm ? Math.Ceiling(cm) : (object)Math.Ceiling(D(A(0)));
                case FunctionOperatorType.Floor: return A(0) is decimal fm ? Math.Floor(fm) : (object)Math.Floor(D(A(0)));
                case FunctionOperatorType.Max: return Criteria.Compare(A(0), A(1), ctx) >= 0 ? A(0) : A(1);
                case FunctionOperatorType.Min: return Criteria.Compare(A(0), A(1), ctx) <= 0 ? A(0) : A(1);
                case FunctionOperatorType.ToInt: return Convert.ToInt32(A(0) is string ? (object)decimal.Parse(S(0), Inv) : A(0), Inv);
                case FunctionOperatorType.ToLong: return Convert.ToInt64(A(0) is string ? (object)decimal.Parse(S(0), Inv) : A(0), Inv);
                case FunctionOperatorType.ToFloat: return Convert.ToSingle(A(0), Inv);
                case FunctionOperatorType.ToDouble: return Convert.ToDouble(A(0), Inv);
                case FunctionOperatorType.ToDecimal: return Convert.ToDecimal(A(0), Inv);
                case FunctionOperatorType.GetDate: return Dt(A(0)).Date;
                case FunctionOperatorType.GetYear: return Dt(A(0)).Year;
                case FunctionOperatorType.GetMonth: return Dt(A(0)).Month;
                case FunctionOperatorType.GetDay: return Dt(A(0)).Day;
                case FunctionOperatorType.GetHour: return Dt(A(0)).Hour;
                case FunctionOperatorType.GetMinute: return Dt(A(0)).Minute;
                case FunctionOperatorType.GetSecond: return Dt(A(0)).Second;
                case FunctionOperatorType.GetMilliSecond: return Dt(A(0)).Millisecond;
                case FunctionOperatorType.GetDayOfWeek: return (int)Dt(A(0)).DayOfWeek;
                case FunctionOperatorType.GetDayOfYear: return Dt(A(0)).DayOfYear;
                case FunctionOperatorType.GetTimeOfDay: return Dt(A(0)).TimeOfDay.Ticks;
                case FunctionOperatorType.AddDays: return Dt(A(0)).AddDays(D(A(1)));
                case FunctionOperatorType.AddHours: return Dt(A(0)).AddHours(D(A(1)));
                case FunctionOperatorType.AddMinutes: return Dt(A(0)).AddMinutes(D(A(1)));
                case FunctionOperatorType.AddSeconds: return Dt(A(0)).AddSeconds(D(A(1)));
                case FunctionOperatorType.AddMilliSeconds: return Dt(A(0)).AddMilliseconds(D(A(1)));
                case FunctionOperatorType.AddMonths: return Dt(A(0)).AddMonths(I(A(1)));
                case FunctionOperatorType.AddYears: return Dt(A(0)).AddYears(I(A(1)));
                case FunctionOperatorType.AddTicks: return Dt(A(0)).AddTicks(Convert.ToInt64(A(1), Inv));
                case FunctionOperatorType.AddTimeSpan: return Dt(A(0)) + (A(1) is TimeSpan ts ? ts : TimeSpan.FromTicks(Convert.ToInt64(A(1), Inv)));
                case FunctionOperatorType.DateDiffDay: return (int)(Dt(A(1)).Date - Dt(A(0)).Date).TotalDays;
                case FunctionOperatorType.DateDiffHour: return (int)Math.Floor((Trunc(Dt(A(1)), TimeSpan.TicksPerHour) - Trunc(Dt(A(0)), TimeSpan.TicksPerHour)).TotalHours);
                case FunctionOperatorType.DateDiffMinute: return (int)Math.Floor((Trunc(Dt(A(1)), TimeSpan.TicksPerMinute) - Trunc(Dt(A(0)), TimeSpan.TicksPerMinute)).TotalMinutes);
                case FunctionOperatorType.DateDiffSecond: return (int)Math.Floor((Trunc(Dt(A(1)), TimeSpan.TicksPerSecond) - Trunc(Dt(A(0)), TimeSpan.TicksPerSecond)).TotalSeconds);
                case FunctionOperatorType.DateDiffMilliSecond: return (int)(Dt(A(1)) - Dt(A(0))).TotalMilliseconds;
                case FunctionOperatorType.DateDiffTick: return (Dt(A(1)) - Dt(A(0))).Ticks;
                case FunctionOperatorType.DateDiffMonth: return (Dt(A(1)).Year - Dt(A(0)).Year) * 12 + Dt(A(1)).Month - Dt(A(0)).Month;
                case FunctionOperatorType.DateDiffYear: return Dt(A(1)).Year - Dt(A(0)).Year;
                default: throw new InvalidOperationException("Function not supported: " + t);
            }
        }
        static DateTime Trunc(DateTime d, long ticks) => new DateTime(d.Ticks - d.Ticks % ticks);
    }

    /// <summary>Recursive-descent parser of the criteria text.</summary>
    internal sealed class CriteriaParser
    {
        private readonly string _s;
        private readonly object[] _params;
        private int _pos, _paramIndex;

        public CriteriaParser(string s, object[] parameters) { _s = s; _params = parameters ?? new object[0]; }

        public CriteriaOperator ParseAll()
        {
            var r = ParseOr();
            SkipWs();
            if (_pos < _s.Length) throw Error("Unexpected text");
            return r;
        }

        Exception Error(string msg) => new CriteriaParserException($"{msg} at position {_pos} in: {_s}");

        void SkipWs() { while (_pos < _s.Length && char.IsWhiteSpace(_s[_pos])) _pos++; }
        bool Peek(string tok)
        {
            SkipWs();
            return string.CompareOrdinal(_s, _pos, tok, 0, tok.Length) == 0;
        }
        bool Accept(string tok) { if (Peek(tok)) { _pos += tok.Length; return true; } return false; }
        void Expect(string tok) { if (!Accept(tok)) throw Error("Expected '" + tok + "'"); }
        bool PeekKeyword(string kw)
        {
            SkipWs();
            if (_pos + kw.Length > _s.Length || string.Compare(_s, _pos, kw, 0, kw.Length, StringComparison.OrdinalIgnoreCase) != 0) return false;
            int e = _pos + kw.Length;
            return e >= _s.Length || !(char.IsLetterOrDigit(_s[e]) || _s[e] == '_');
        }
        bool AcceptKeyword(string kw) { if (PeekKeyword(kw)) { _pos += kw.Length; return true; } return false; }

        CriteriaOperator ParseOr()
        {
            var left = ParseAnd();
            var list = new List<CriteriaOperator> { left };
            while (AcceptKeyword("Or") || Accept("||")) list.Add(ParseAnd());
            return list.Count == 1 ? left : new GroupOperator(GroupOperatorType.Or, list);
        }
        CriteriaOperator ParseAnd()
        {
            var left = ParseNot();
            var list = new List<CriteriaOperator> { left };
            while (AcceptKeyword("And") || Accept("&&")) list.Add(ParseNot());
            return list.Count == 1 ? left : new GroupOperator(GroupOperatorType.And, list);
        }
        CriteriaOperator ParseNot()
        {
            if (AcceptKeyword("Not") || (Peek("!") && !Peek("!=") && Accept("!"))) return new UnaryOperator(UnaryOperatorType.Not, ParseNot());
            return ParseComparison();
        }
        CriteriaOperator ParseComparison()
        {
            var left = ParseBitwise();
            while (true)
            {
                if (Accept("==") || Accept("=")) left = new BinaryOperator(left, ParseBitwise(), BinaryOperatorType.Equal);
                else if (Accept("<>") || Accept("!=")) left = new BinaryOperator(left, ParseBitwise(), BinaryOperatorType.NotEqual);
                else if (Accept("<=")) left = new BinaryOperator(left, ParseBitwise(), BinaryOperatorType.LessOrEqual);
                else if (Accept(">=")) left = new BinaryOperator(left, ParseBitwise(), BinaryOperatorType.GreaterOrEqual);
                else if (Accept("<")) left = new BinaryOperator(left, ParseBitwise(), BinaryOperatorType.Less);
                else if (Accept(">")) left = new BinaryOperator(left, ParseBitwise(), BinaryOperatorType.Greater);
                else if (AcceptKeyword("Like")) left = new BinaryOperator(left, ParseBitwise(), BinaryOperatorType.Like);
                else if (TryNegated(ref left)) { }
                else if (AcceptKeyword("Is"))
                {
                    bool not = AcceptKeyword("Not");
                    if (!AcceptKeyword("Null")) throw Error("Expected Null");
                    CriteriaOperator isnull = new UnaryOperator(UnaryOperatorType.IsNull, left);
                    left = not ? new UnaryOperator(UnaryOperatorType.Not, isnull) : isnull;
                }
                else if (AcceptKeyword("Between"))
                {
                    Expect("(");
                    var b = ParseOr(); Expect(","); var e = ParseOr(); Expect(")");
                    left = new BetweenOperator(left, b, e);
                }
                else if (AcceptKeyword("In"))
                {
                    Expect("(");
                    var items = new List<CriteriaOperator>();
                    if (!Peek(")")) { do items.Add(ParseOr()); while (Accept(",")); }
                    Expect(")");
                    left = new InOperator(left, items);
                }
                else return left;
            }
        }
        // "[A] Not Like 'x'", "[A] Not In (...)", "[A] Not Between(...)"
        bool TryNegated(ref CriteriaOperator left)
        {
            int save = _pos;
            if (!AcceptKeyword("Not")) return false;
            if (!(PeekKeyword("Like") || PeekKeyword("In") || PeekKeyword("Between"))) { _pos = save; return false; }
            var inner = ParseComparisonTail(left);
            left = new UnaryOperator(UnaryOperatorType.Not, inner);
            return true;
        }
        CriteriaOperator ParseComparisonTail(CriteriaOperator left)
        {
            if (AcceptKeyword("Like")) return new BinaryOperator(left, ParseBitwise(), BinaryOperatorType.Like);
            if (AcceptKeyword("Between"))
            {
                Expect("(");
                var b = ParseOr(); Expect(","); var e = ParseOr(); Expect(")");
                return new BetweenOperator(left, b, e);
            }
            if (!AcceptKeyword("In")) throw Error("Expected In");
            Expect("(");
            var items = new List<CriteriaOperator>();
            if (!Peek(")")) { do items.Add(ParseOr()); while (Accept(",")); }
            Expect(")");
            return new InOperator(left, items);
        }
        CriteriaOperator ParseBitwise()
        {
            var left = ParseAdditive();
            while (true)
            {
                if (Peek("&&") || Peek("||")) return left;
                if (Accept("&")) left = new BinaryOperator(left, ParseAdditive(), BinaryOperatorType.BitwiseAnd);
                else if (Accept("|")) left = new BinaryOperator(left, ParseAdditive(), BinaryOperatorType.BitwiseOr);
                else if (Accept("^")) left = new BinaryOperator(left, ParseAdditive(), BinaryOperatorType.BitwiseXor);
                else return left;
            }
        }
        CriteriaOperator ParseAdditive()
        {
            var left = ParseMultiplicative();
            while (true)
            {
                if (Accept("+")) left = new BinaryOperator(left, ParseMultiplicative(), BinaryOperatorType.Plus);
                else if (Accept("-")) left = new BinaryOperator(left, ParseMultiplicative(), BinaryOperatorType.Minus);
                else return left;
            }
        }
        CriteriaOperator ParseMultiplicative()
        {
            var left = ParseUnary();
            while (true)
            {
                if (Accept("*")) left = new BinaryOperator(left, ParseUnary(), BinaryOperatorType.Multiply);
                else if (Accept("/")) left = new BinaryOperator(left, ParseUnary(), BinaryOperatorType.Divide);
                else if (Accept("%")) left = new BinaryOperator(left, ParseUnary(), BinaryOperatorType.Modulo);
                else return left;
            }
        }
        CriteriaOperator ParseUnary()
        {
            if (Accept("-"))
            {
                var o = ParseUnary();
                if (o is OperandValue v && Criteria.IsNumeric(v.Value)) return new OperandValue(Criteria.Arith(BinaryOperatorType.Minus, 0, v.Value));
                return new UnaryOperator(UnaryOperatorType.Minus, o);
            }
            if (Accept("+")) return new UnaryOperator(UnaryOperatorType.Plus, ParseUnary());
            if (Accept("~")) return new UnaryOperator(UnaryOperatorType.BitwiseNot, ParseUnary());
            if (PeekKeyword("Not")) { _pos += 3; return new UnaryOperator(UnaryOperatorType.Not, ParseUnary()); }
            return ParsePrimary();
        }

        CriteriaOperator ParsePrimary()
        {
            SkipWs();
            if (_pos >= _s.Length) throw Error("Unexpected end");
            char c = _s[_pos];
            if (c == '(') { _pos++; var r = ParseOr(); Expect(")"); return r; }
            // A bracket reads a plain property name only. DevExpress also parses collection
            // aggregates such as [Orders][].Count() into aggregate operands. Here the second
            // bracket is left over, and ParseAll throws a CriteriaParserException for unexpected
            // text.
            if (c == '[') return new OperandProperty(ReadBracketed());
            if (c == '\'') return new OperandValue(ReadString());
            if (c == '#') return new OperandValue(ReadDate());
            if (c == '?') { _pos++; return new OperandValue(_paramIndex < _params.Length ? _params[_paramIndex++] : null); }
            if (c == '{') { int e = _s.IndexOf('}', _pos); if (e < 0) throw Error("Unclosed {"); var g = Guid.Parse(_s.Substring(_pos + 1, e - _pos - 1)); _pos = e + 1; return new OperandValue(g); }
            if (char.IsDigit(c) || (c == '.' && _pos + 1 < _s.Length && char.IsDigit(_s[_pos + 1]))) return new OperandValue(ReadNumber());
            if (char.IsLetter(c) || c == '_' || c == '^')
            {
                string id = ReadIdentifier();
                if (string.Equals(id, "null", StringComparison.OrdinalIgnoreCase)) return new OperandValue(null);
                if (string.Equals(id, "true", StringComparison.OrdinalIgnoreCase)) return new OperandValue(true);
                if (string.Equals(id, "false", StringComparison.OrdinalIgnoreCase)) return new OperandValue(false);
                if (Peek("(")) { _pos++; return ParseFunction(id); }
                return new OperandProperty(id);
            }
            throw Error("Unexpected character '" + c + "'");
        }

        CriteriaOperator ParseFunction(string name)
        {
            var args = new List<CriteriaOperator>();
            if (!Peek(")")) { do args.Add(ParseOr()); while (Accept(",")); }
            Expect(")");
            if (!name.All(char.IsDigit) && Enum.TryParse(name, true, out FunctionOperatorType t) && t != FunctionOperatorType.None && t != FunctionOperatorType.Custom && t != FunctionOperatorType.CustomNonDeterministic)
                return new FunctionOperator(t, args.ToArray());
            if (string.Equals(name, "IIF", StringComparison.OrdinalIgnoreCase)) return new FunctionOperator(FunctionOperatorType.Iif, args.ToArray());
            if (string.Equals(name, "Custom", StringComparison.OrdinalIgnoreCase) && args.Count > 0 && args[0] is OperandValue ov)
                return new FunctionOperator(Convert.ToString(ov.Value), args.Skip(1).ToArray());
            return new FunctionOperator(name, args.ToArray());
        }

        string ReadIdentifier()
        {
            int st = _pos;
            while (_pos < _s.Length && (char.IsLetterOrDigit(_s[_pos]) || _s[_pos] == '_' || _s[_pos] == '.' || _s[_pos] == '^')) _pos++;
            return _s.Substring(st, _pos - st);
        }
        string ReadBracketed()
        {
            _pos++; // [
            var sb = new StringBuilder();
            while (_pos < _s.Length)
            {
                char c = _s[_pos];
                if (c == '\\' && _pos + 1 < _s.Length) { sb.Append(_s[_pos + 1]); _pos += 2; continue; }
                if (c == ']') { _pos++; return sb.ToString(); }
                sb.Append(c); _pos++;
            }
            throw Error("Unclosed [");
        }
        string ReadString()
        {
            _pos++; // '
            var sb = new StringBuilder();
            while (_pos < _s.Length)
            {
                char c = _s[_pos];
                if (c == '\'')
                {
                    if (_pos + 1 < _s.Length && _s[_pos + 1] == '\'') { sb.Append('\''); _pos += 2; continue; }
                    _pos++;
                    if (_pos < _s.Length && _s[_pos] == 'c' && sb.Length == 1 && (_pos + 1 >= _s.Length || !char.IsLetterOrDigit(_s[_pos + 1]))) _pos++;
                    return sb.ToString();
                }
                sb.Append(c); _pos++;
            }
            throw Error("Unclosed string");
        }
        object ReadDate()
        {
            int e = _s.IndexOf('#', _pos + 1);
            if (e < 0) throw Error("Unclosed #");
            string text = _s.Substring(_pos + 1, e - _pos - 1).Trim();
            _pos = e + 1;
            string[] formats = { "yyyy-MM-dd", "yyyy-MM-dd HH:mm", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.fff", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-ddTHH:mm:ss.fff", "yyyy-MM-dd H:mm:ss", "yyyy-MM-dd HH:mm:ss.fffffff" };
            if (DateTime.TryParseExact(text, formats, CultureInfo.InvariantCulture, DateTimeStyles.None, out var d)) return d;
            if (DateTime.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.None, out d)) return d;
            if (TimeSpan.TryParse(text, CultureInfo.InvariantCulture, out var ts)) return ts;
            throw Error("Bad date literal #" + text + "#");
        }
        object ReadNumber()
        {
            int st = _pos;
            while (_pos < _s.Length && (char.IsDigit(_s[_pos]) || _s[_pos] == '.')) _pos++;
            if (_pos < _s.Length && (_s[_pos] == 'e' || _s[_pos] == 'E') && _pos + 1 < _s.Length && (char.IsDigit(_s[_pos + 1]) || _s[_pos + 1] == '-' || _s[_pos + 1] == '+'))
            { _pos += 2; while (_pos < _s.Length && char.IsDigit(_s[_pos])) _pos++; }
            string num = _s.Substring(st, _pos - st);
            var inv = CultureInfo.InvariantCulture;
            char suffix = _pos < _s.Length ? char.ToLowerInvariant(_s[_pos]) : '\0';
            bool suffixEnds = _pos + 1 >= _s.Length || !char.IsLetterOrDigit(_s[_pos + 1]);
            if (suffixEnds)
            {
                switch (suffix)
                {
                    case 'm': _pos++; return decimal.Parse(num, NumberStyles.Float, inv);
                    case 'f': _pos++; return float.Parse(num, NumberStyles.Float, inv);
                    case 'd': _pos++; return double.Parse(num, NumberStyles.Float, inv);
                    case 'l': _pos++; return long.Parse(num, inv);
                    case 'i': _pos++; return int.Parse(num, inv);
                    case 's': _pos++; return short.Parse(num, inv);
                    case 'b': _pos++; return byte.Parse(num, inv);
                }
            }
            if (num.IndexOfAny(new[] { '.', 'e', 'E' }) >= 0) return double.Parse(num, NumberStyles.Float, inv);
            if (int.TryParse(num, NumberStyles.Integer, inv, out var i)) return i;
            if (long.TryParse(num, NumberStyles.Integer, inv, out var l)) return l;
            return decimal.Parse(num, inv);
        }
    }
}
