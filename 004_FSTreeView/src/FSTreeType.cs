/*
 * Kinds of tree node; Dummy, the default, marks a placeholder child.
 */
namespace FSTreeView
{
    internal enum FSTreeType : int
    {
        Dummy = 0,
        Root = 1,
        Directory = 2,
        File = 3
    }
}
