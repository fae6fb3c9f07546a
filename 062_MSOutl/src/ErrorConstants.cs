/*
 * Integer error codes, numbered upward from 32000, one per named condition.
 */
namespace MSOutl
{
    public enum ErrorConstants : int
    {
        outBadPicFormat = 32000,
        outBadIndentation = 32001,
        outOutOfMemory = 32002,
        outParentNotExpanded = 32003
    }
}
