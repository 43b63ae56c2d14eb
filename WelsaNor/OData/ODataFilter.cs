/*
 * Joins constraints into one OData expression with "and", so ClientCode eq 'C1' and Status eq 'A'
 * must both hold. An empty list yields an empty string. The list passed in is kept as given, not
 * copied.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace WelsaNor.OData
{
    public class ODataFilter
    {
        public IList<ODataConstraint> Constraints { get; set; }

        public ODataFilter(string column, string value, ConstraintType constraintType)
        {
            Constraints = new List<ODataConstraint>
            {
                new ODataConstraint(column, value, constraintType)
            };
        }

        public ODataFilter(IList<ODataConstraint> constraints)
        {
            Constraints = constraints;
        }

        public override string ToString()
        {
            return String.Join(" and ", Constraints.Select(con => con.ToString()));
        }
    }
}
