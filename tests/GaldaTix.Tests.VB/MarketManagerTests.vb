Imports System.Windows.Forms
Imports GaldaTix.MarketManager
Imports GaldaTix.Utils.Db
Imports Xunit

''' <summary>
''' Менеджер на замене SQL Server (stubs/SqlServer, ее запускает test.sh).
''' </summary>
<Trait("Category", "SqlServer")>
Public Class MarketManagerTests

    <Fact>
    Public Sub MenuShowsServerWithItsDatabases()
        Dim added As String = "Менеджер_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Using connection = DbUtils.CreateServiceConnection("master")
            connection.Open()
            connection.ExecuteNonQuery("CREATE DATABASE [" & added & "]")
        End Using
        Try
            ' Как App.Main: службы резервирования (GV), затем главное окно; Load строит дерево сервера.
            Assert.True(GV.IsInitialized)
            Using f As New GaldaTix.MarketManager.menu
                f.Show()
                Dim server As TreeNode = CType(f.Controls.Find("trvMenu", True)(0), TreeView).Nodes("Server")
                Assert.Equal(1, server.ImageIndex)
                Dim bases As New List(Of String)
                For Each node As TreeNode In server.Nodes("Bases").Nodes
                    bases.Add(CStr(node.Tag))
                Next
                Assert.Contains("Market", bases)
                Assert.Contains(added, bases)
                Assert.DoesNotContain("master", bases)
            End Using
        Finally
            GV.Done()
            ' Дерево открывало соединения с базой; пул держит их, пока его не очистить.
            System.Data.SqlClient.SqlConnection.ClearAllPools()
            Using connection = DbUtils.CreateServiceConnection("master")
                connection.Open()
                connection.ExecuteNonQuery("ALTER DATABASE [" & added & "] SET SINGLE_USER WITH ROLLBACK IMMEDIATE")
                connection.ExecuteNonQuery("DROP DATABASE [" & added & "]")
            End Using
        End Try
    End Sub

End Class
