/*
 * Check states written into the state-image bits of a native tree item.
 */
namespace FSTreeView
{
    internal enum FSTreeState : uint
    {
        None = 0, 
        Unchecked = 0x1000,
        Checked = 0x2000,
        Indeterminate = 0x3000
    }
}
