/*
 * Integer values for the two border styles: none and fixed single.
 */
namespace MSOutl
{
    public enum BorderStyleConstants : int
    {
        outNone = 0,
        outFixedSingle = 1
    }
}
