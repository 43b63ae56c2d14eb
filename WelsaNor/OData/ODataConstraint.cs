/*
 * Renders one column test as OData filter text. Equals gives Column eq 'value', StartsWith gives
 * startswith(Column, 'value'), and any other type throws NotSupportedException. Single quotes in
 * the value are doubled, so O'Neil becomes 'O''Neil'. A null value leaves the quotes empty.
 */
using System;

namespace WelsaNor.OData
{
    public class ODataConstraint
    {
        public string Column { get; set; }
        public string Value { get; set; }
        public ConstraintType ConstraintType { get; set; }

        public ODataConstraint(string column, string value, ConstraintType type)
        {
            Column = column;
            Value = value;
            ConstraintType = type;
        }

        public override String ToString()
        {
            switch (ConstraintType)
            {
                case ConstraintType.Equals:
                    return Column + " eq '" + EscapeValue(Value) + "'";

                case ConstraintType.StartsWith:
                    return "startswith(" + Column + ", '" + EscapeValue(Value) + "')";

                default:
                    throw new NotSupportedException();
            }
        }

        private static string EscapeValue(string value)
        {
            return value?.Replace("'", "''");
        }
    }
}
