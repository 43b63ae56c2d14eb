/*
 * Lists the comparisons ODataConstraint can render: equality and prefix match.
 */
namespace WelsaNor.OData
{
    public enum ConstraintType
    {
        Equals,
        StartsWith
    }
}
