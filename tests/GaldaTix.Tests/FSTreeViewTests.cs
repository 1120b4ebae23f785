/*
 * Shows an FSTreeView on a form, expands the "/" node under the tree's first node, and checks that
 * its children are exactly the names of the folders directly under the file system root. Both
 * sides are sorted, so the order the control lists them in does not matter.
 */
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Xunit;

namespace GaldaTix.Tests
{
    // Формы Mono (одно соединение с X) — из одного потока за раз: классы с формами в одной коллекции.
    [Collection("WinForms")]
    public class FSTreeViewTests
    {
        [Fact]
        public void ListsMachineRootAndItsFoldersOnExpand()
        {
            using (var form = new Form())
            {
                var tree = new FSTreeView.FSTreeView();
                form.Controls.Add(tree);
                form.Show();

                TreeNode machine = tree.Nodes[0];
                TreeNode root = machine.Nodes.Cast<TreeNode>().Single(n => n.Text == "/");
                root.Expand();

                var expected = new DirectoryInfo("/").GetDirectories().Select(d => d.Name).OrderBy(n => n);
                Assert.Equal(expected, root.Nodes.Cast<TreeNode>().Select(n => n.Text).OrderBy(n => n));
            }
        }
    }
}
