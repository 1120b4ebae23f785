' Runs a tray-resident window that manages the local SQL Server instance through SQL-DMO. A tree
' lists the server and its user databases. Under each database it shows task nodes plus the
' web-shop and exchange-schema items read from that database. Left or right clicks pass a node's
' Name to OpenRightForm, which closes the previous panel, chooses a form by matching substrings of
' that Name, sets Conf.ActiveBaseName from a node Tag and docks the form to the right of the menu.
' Node Names carry a kind prefix plus an index or item name, and Tags hold either the database
' name (String) or an item id (Integer). Two timers and the notify icon mirror GV.BackupService's
' run state.
Imports System.Data.SqlClient
Imports System.ServiceProcess
Imports GaldaTix.Utils
Imports GaldaTix.Utils.Db
Imports GaldaTix.Utils.Forms

Public Class menu

    ''' <summary>
    ''' Kind prefixes shared by tree node Names and context-menu item Names. They are tested with
    ''' IndexOf or StartsWith, never with equality, so a Name matches whenever it contains the
    ''' prefix, whatever suffix follows.
    ''' </summary>
    Const NodeNameWebMagazins As String = "WebMagazins"
    Const NodeNameItemWebMagazin As String = "ItemWebMagazin"
    Const NodeNameMarketExchangeSchemas As String = "MarketExchangeSchemas"
    Const NodeNameMarketExchangeSchemaItem As String = "MarketExchangeSchemaItem"
    Const NodeNameServer As String = "Server"

    ''' <summary>
    ''' The single docked panel at any time. WithEvents lets its FormClosed bring the menu back to
    ''' the front, and SafeCloseRightForm disposes it before any replacement is created.
    ''' </summary>
    Private WithEvents rightForm As Form
    ''' <summary>
    ''' Set to True only by the "add" context-menu items, and read and cleared by OpenRightForm.
    ''' CreateContextMenu also clears them on every right-click, so a stale True cannot leak into a
    ''' later left-click.
    ''' </summary>
    Private createNewMarketExchangeSchema As Boolean
    Private createNewWebMagazin As Boolean


    ''' <summary>
    ''' Built from _iconsState images 0 and 1 in SetupNotifyIcon, then swapped onto the notify icon
    ''' by UpdateIconState.
    ''' </summary>
    Private _runIcon As Icon
    Private _stopIcon As Icon
    ''' <summary>
    ''' True only after the load-time connect succeeds or after "Старт" from the server node.
    ''' OpenRightForm opens nothing while it is False, and expanding the "Bases" node is cancelled.
    ''' </summary>
    Private isServerStateRun As Boolean


    ''' <summary>
    ''' Panel size at the designer's font scale. It is used both to centre the menu at load and,
    ''' once rescaled, as the fixed size of non-full-view panels.
    ''' </summary>
    Private Shared ReadOnly RightFormMaxSize As New Size(550, 570)

    ''' <summary>
    ''' Captured by position from the designer tree: the first root node, then its first and fourth
    ''' children. Reordering the designer's nodes silently repoints these fields.
    ''' </summary>
    Dim serverSqlNode As TreeNode
    Dim dbsListNode As TreeNode
    Dim usersNode As TreeNode

    Private docking As DockFormController

    ''' <summary>
    ''' The node fields can only be read after InitializeComponent, because the tree's nodes are
    ''' created there.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        docking = New DockFormController(Me)

        serverSqlNode = trvMenu.Nodes(0)
        dbsListNode = serverSqlNode.Nodes(0)
        usersNode = serverSqlNode.Nodes(3)
    End Sub

    Private Sub menu_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' SetupNotifyIcon returns False only when an SQL-DMO object cannot be created. The app
        ' then closes, because every tree action depends on SQL-DMO.
        If Not SetupNotifyIcon() Then
            Me.Close()
            Exit Sub
        End If

        Dim smallArea As Rectangle = SystemInformation.WorkingArea
        ' Centres the menu together with a full-size right panel by halving the space left after
        ' subtracting both widths; the panel stands beside the menu, so only the menu's height
        ' counts. For example, a 1920-wide area, a 550 panel and a 250 menu give x
        ' = (1920 - 550 - 250) / 2 = 560.
        Dim menuLocation As Point = smallArea.Location + SizeExtension.DivideBy(smallArea.Size - New Size(RightFormMaxSize.Width, 0) - Me.Size, 2)
        Me.Location = menuLocation

        ' Ensures the backup service is running whenever the manager starts.
        If Not GV.BackupService.RunState Then GV.BackupService.StartService()

        serverSqlNode.Expand()
        ' Image 2 marks the server node until a connection succeeds below, which switches it to
        ' image 1.
        serverSqlNode.ImageIndex = 2
        serverSqlNode.SelectedImageIndex = 2

        ' The flag starts False, and only a successful Connect sets it. Any exception from Status
        ' or Connect is swallowed, which leaves the server treated as not running for the whole
        ' session until "Старт" is used.
        Me.isServerStateRun = False
        Using servDmo As New Com.SqlDmoSqlServer
            With servDmo.Value
                .LoginSecure = True
                .Name = System.Environment.MachineName
                Try
                    If .Status <> SQLDMO.SQLDMO_SVCSTATUS_TYPE.SQLDMOSvc_Stopped Then
                        .Connect(System.Environment.MachineName)
                        serverSqlNode.ImageIndex = 1
                        serverSqlNode.SelectedImageIndex = 1
                        Me.isServerStateRun = True
                    End If
                Catch ex As Exception
                End Try
            End With
        End Using
        dbsListNode.Expand()
        ' The window starts hidden. ShowForm, reached from a tray double-click, the tray menu or a
        ' second launch, makes it visible.
        Me.Hide()
    End Sub

#Region "Tree Menu"
    ''' <summary>
    ''' Only the node named "Bases" is handled. The database list is rebuilt from the server on
    ''' every expand, so it reflects databases attached or detached since the last expand.
    ''' </summary>
    Private Sub trvMenu_BeforeExpand_BeforeExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles trvMenu.BeforeExpand
        Select Case e.Node.Name
            Case "Bases"
                If Not Me.isServerStateRun Then
                    e.Cancel = True
                    Exit Sub
                End If

                Me.BuildBasesList()
        End Select
    End Sub

    ''' <summary>
    ''' Left and middle clicks select the node under the cursor and open its panel. Clicking the
    ''' plus/minus glyph or a web-shop or exchange-schema list node only closes the current panel,
    ''' because OpenRightForm("") matches no form.
    ''' </summary>
    Private Sub trvMenu_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles trvMenu.MouseClick
        If e.Button <> System.Windows.Forms.MouseButtons.Right Then
            Me.trvMenu.SelectedNode = Me.trvMenu.GetNodeAt(e.Location)
            If Me.trvMenu.HitTest(e.Location).Location = TreeViewHitTestLocations.PlusMinus Then
                Me.OpenRightForm(String.Empty)
                Exit Sub
            End If
            If Me.trvMenu.SelectedNode Is Nothing Then
                Exit Sub
            End If
            If (Me.trvMenu.SelectedNode.Name.IndexOf(NodeNameWebMagazins) <> -1) Then
                Me.OpenRightForm(String.Empty)
                Exit Sub
            End If
            If (Me.trvMenu.SelectedNode.Name.IndexOf(NodeNameMarketExchangeSchemas) <> -1) Then
                Me.OpenRightForm(String.Empty)
                Exit Sub
            End If
            ' The node's Name chooses the form. For example, clicking the child "Detach2" opens
            ' DetachDbForm for the database in its Tag, and clicking "BaseM2" opens BaseInfo.
            Me.OpenRightForm(Me.trvMenu.SelectedNode.Name, Me.trvMenu.SelectedNode, Me.trvMenu.SelectedNode.Parent)
        End If
    End Sub

    ''' <summary>
    ''' Selection must move on MouseDown rather than MouseClick, so that CreateContextMenu builds
    ''' items for the right-clicked node and ItemClicked later acts on that same node.
    ''' Right-clicking empty space leaves an empty menu.
    ''' </summary>
    Private Sub trvMenu_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles trvMenu.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Right Then
            Me.trvMenu.SelectedNode = Me.trvMenu.GetNodeAt(e.Location)
            If Me.trvMenu.SelectedNode Is Nothing Then
                Me.ContextMenuStrip1.Items.Clear()
                Exit Sub
            End If
            CreateContextMenu(Me.trvMenu.SelectedNode)
        End If
    End Sub

    ''' <summary>
    ''' Hides the strip first so that confirmation and error dialogs do not appear under an open
    ''' menu. Server and database actions are dispatched by item Text, while add and delete items
    ''' are dispatched by the Name that CreateContextMenu gave them.
    ''' </summary>
    Private Sub ContextMenuStrip1_ItemClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles ContextMenuStrip1.ItemClicked
        Me.ContextMenuStrip1.Visible = False

        Select Case e.ClickedItem.Text
            ' "Обновить" is added for every node, and it always rebuilds the entire database list,
            ' whichever node was clicked.
            Case "Обновить"
                Me.BuildBasesList()
                Exit Sub
        End Select

        If Me.trvMenu.SelectedNode.Name = NodeNameServer Then
            If e.ClickedItem.Text = "Старт" Then
                Using servDmo As New Com.SqlDmoSqlServer
                    With servDmo.Value
                        .LoginSecure = True
                        ' Start(False, ...) starts the service on this machine without connecting.
                        ' The flag and icon are then set to running without checking the result.
                        .Start(False, System.Environment.MachineName)
                    End With
                End Using
                Me.isServerStateRun = True
                Me.trvMenu.SelectedNode.ImageIndex = 1
                Me.trvMenu.SelectedNode.SelectedImageIndex = 1
            End If
            If e.ClickedItem.Text = "Стоп" Then
                Using servDmo As New Com.SqlDmoSqlServer
                    With servDmo.Value
                        .LoginSecure = True
                        .Stop()
                        ' Polls every millisecond until SQL-DMO reports the Stopping status. It
                        ' returns at that point, not when the service is fully stopped.
                        While .Status <> SQLDMO.SQLDMO_SVCSTATUS_TYPE.SQLDMOSvc_Stopping
                            System.Threading.Thread.Sleep(1)
                        End While
                    End With
                End Using
                Me.isServerStateRun = False
                Me.trvMenu.SelectedNode.ImageIndex = 11
                Me.trvMenu.SelectedNode.SelectedImageIndex = 11
            End If
        End If

        ' Works from either the list node or an item node. OpenRightForm receives the create flag,
        ' so the panel opens with id 0. When an item was right-clicked, the selection then moves
        ' to its list node.
        If e.ClickedItem.Name = NodeNameWebMagazins Then
            createNewWebMagazin = True
            Me.OpenRightForm(Me.trvMenu.SelectedNode.Name, Me.trvMenu.SelectedNode, Me.trvMenu.SelectedNode.Parent)
            If (Me.trvMenu.SelectedNode.Name.StartsWith(NodeNameItemWebMagazin)) Then
                Me.trvMenu.SelectedNode = Me.trvMenu.SelectedNode.Parent
            End If
        End If
        If e.ClickedItem.Name = NodeNameItemWebMagazin Then
            If Me.AskBoxYesNo("Удалить Веб магазин?") = DialogResult.No Then
                Return
            End If

            ' The list node's Tag holds the database name, and the item's Tag holds its Cod.
            Dim cotainerNode As TreeNode = Me.trvMenu.SelectedNode.Parent
            Dim baseName As String = CStr(cotainerNode.Tag)
            ' Removal happens in the sync service first and then in the database. The tree node is
            ' removed, and the open panel closed, only if both steps succeed.
            If DeleteWebMagazin(baseName, CInt(Me.trvMenu.SelectedNode.Tag)) Then
                Me.SafeCloseRightForm()

                cotainerNode.Nodes.Remove(Me.trvMenu.SelectedNode)
                Me.trvMenu.SelectedNode = cotainerNode
            End If
        End If

        If e.ClickedItem.Name = NodeNameMarketExchangeSchemas Then
            createNewMarketExchangeSchema = True
            Me.OpenRightForm(Me.trvMenu.SelectedNode.Name, Me.trvMenu.SelectedNode, Me.trvMenu.SelectedNode.Parent)
            If (Me.trvMenu.SelectedNode.Name.StartsWith(NodeNameMarketExchangeSchemaItem)) Then
                Me.trvMenu.SelectedNode = Me.trvMenu.SelectedNode.Parent
            End If
        End If
        If e.ClickedItem.Name = NodeNameMarketExchangeSchemaItem Then
            If Me.AskBoxYesNo("Удалить Схему обмена?") = DialogResult.No Then
                Return
            End If

            Dim cotainerNode As TreeNode = Me.trvMenu.SelectedNode.Parent
            Dim baseName As String = CStr(cotainerNode.Tag)
            If DeleteMarketExchangeSchema(baseName, CInt(Me.trvMenu.SelectedNode.Tag)) Then
                Me.SafeCloseRightForm()

                cotainerNode.Nodes.Remove(Me.trvMenu.SelectedNode)
                Me.trvMenu.SelectedNode = cotainerNode
            End If
        End If

        ' Right-click actions on a database node reuse the task panels. "Backup" and "Detach"
        ' contain the substrings OpenRightForm matches, and the BaseM node's Tag supplies the
        ' database name.
        If (Me.trvMenu.SelectedNode.Name.IndexOf("BaseM") <> -1) Then
            Select Case e.ClickedItem.Text
                Case "Сохранить"
                    Me.OpenRightForm("Backup", Me.trvMenu.SelectedNode, Nothing)
                Case "Отключить"
                    Me.OpenRightForm("Detach", Me.trvMenu.SelectedNode, Nothing)
                Case "Свойства"
                    Me.OpenRightForm("BaseInfo")
                Case Else
                    Return
            End Select
        End If
    End Sub

    Private Sub ManagerMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ManagerMenuItem.Click
        Me.ShowForm()
    End Sub

    Private Sub StartMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StartMenuItem.Click
        If Not GV.BackupService.RunState Then
            GV.BackupService.StartService()
        End If
    End Sub

    Private Sub StopMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StopMenuItem.Click
        ' Shows the "stopped" balloon before the stop is requested, and shows it even if the
        ' service was not running.
        Me._notifyIcon.ShowBalloonTip(2000)
        If GV.BackupService.RunState Then
            GV.BackupService.StopService()
        End If
    End Sub

    Private Sub ExitMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitMenuItem.Click
        Me.SafeCloseRightForm()
        Me.Close()
    End Sub

    Private Sub _notifyIcon_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles _notifyIcon.MouseDoubleClick
        Me.ShowForm()
    End Sub

    ''' <summary>
    ''' Repeats the "stopped" balloon on every tick for as long as the backup service is down.
    ''' </summary>
    Private Sub UpdateBallonTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UpdateBallonTimer.Tick
        If Not GV.BackupService.RunState Then
            Me._notifyIcon.ShowBalloonTip(200)
        End If
    End Sub

    Private Sub UpdateStateTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UpdateStateTimer.Tick
        ' The first tick runs at the designer's interval. Every tick after that runs at 3 seconds.
        Me.UpdateStateTimer.Interval = 3000
        UpdateIconState()
    End Sub

    Private Sub rightForm_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles rightForm.FormClosed
        ' Raised after any panel closes, including closes through SafeCloseRightForm, so the menu
        ' returns above other windows.
        Me.BringToFront()
    End Sub

#End Region

    Private Sub Panel1_MouseClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Panel1.MouseClick
        Using aboutForm As New About
            aboutForm.ShowDialog()
        End Using
    End Sub

#Region "WebMagazins' nodes"
    Private Const NodeNameWebMagazin As String = "WebMagazin"

    ''' <summary>
    ''' Active and inactive icon indexes in the tree's image list. Both AddWebMagazins and the
    ''' change methods use them, so loaded, added and edited nodes look alike.
    ''' </summary>
    Private Shared Function GetWebMagazinActiveImageIndex(ByVal active As Boolean) As Integer
        If active Then
            Return 17
        End If
        Return 20
    End Function

    Private Shared Function GetExchangeSchemaActiveImageIndex(ByVal active As Boolean) As Integer
        If active Then
            Return 21
        End If
        Return 22
    End Function

    ''' <summary>
    ''' Adds one web-shop node under the given list node. Its Name is the prefix plus the shop name,
    ''' and its Tag is the id. Afterwards the list node is selected and its children are re-sorted.
    ''' </summary>
    Public Sub AddTreeNodeWebMagazin(ByVal parentNode As TreeNode, ByVal id As Integer, ByVal webMagazinName As String, ByVal active As Boolean)
        Dim newNode As TreeNode = parentNode.Nodes.Add(webMagazinName)
        newNode.Name = NodeNameItemWebMagazin & webMagazinName
        newNode.ImageIndex = GetWebMagazinActiveImageIndex(active)
        newNode.SelectedImageIndex = GetWebMagazinActiveImageIndex(active)
        newNode.Tag = id

        Me.trvMenu.SelectedNode = parentNode
        SortChildNodes(parentNode)
    End Sub

    ''' <summary>
    ''' Same as AddTreeNodeWebMagazin, but for an exchange schema under a schema list node.
    ''' </summary>
    Public Sub AddTreeNodeMarketExchange(ByVal parentNode As TreeNode, ByVal cod As Integer, ByVal exchangeSchemaName As String, ByVal active As Boolean)
        Dim newNode As TreeNode = parentNode.Nodes.Add(exchangeSchemaName)
        newNode.Name = NodeNameMarketExchangeSchemaItem & exchangeSchemaName
        newNode.ImageIndex = GetExchangeSchemaActiveImageIndex(active)
        newNode.SelectedImageIndex = GetExchangeSchemaActiveImageIndex(active)
        newNode.Tag = cod

        Me.trvMenu.SelectedNode = parentNode
        SortChildNodes(parentNode)
    End Sub

    ''' <summary>
    ''' Finds the first child whose Tag equals cod and renames it, retitles it and updates its
    ''' icons. The Object-to-Integer comparison is late-bound. When no child matches, nothing
    ''' changes, but the children are still re-sorted.
    ''' </summary>
    Public Shared Sub ChangeTreeNodeWebMagazin(ByVal parentNode As TreeNode, ByVal cod As Integer, ByVal webMagazinName As String, ByVal active As Boolean)
        For i As Integer = 0 To parentNode.Nodes.Count - 1
            If parentNode.Nodes(i).Tag <> cod Then Continue For

            With parentNode.Nodes(i)
                .Name = NodeNameItemWebMagazin & webMagazinName
                .Text = webMagazinName
                .ImageIndex = GetWebMagazinActiveImageIndex(active)
                .SelectedImageIndex = GetWebMagazinActiveImageIndex(active)
            End With

            Exit For
        Next i

        SortChildNodes(parentNode)
    End Sub

    ''' <summary>
    ''' Exchange-schema counterpart of ChangeTreeNodeWebMagazin, matching on the schema id stored in
    ''' each child's Tag.
    ''' </summary>
    Public Shared Sub ChangeTreeNodeMarketExchange(ByVal parentNode As TreeNode, ByVal id As Integer, ByVal exchangeSchemaName As String, ByVal active As Boolean)
        For i As Integer = 0 To parentNode.Nodes.Count - 1
            If parentNode.Nodes(i).Tag <> id Then Continue For

            With parentNode.Nodes(i)
                .Name = NodeNameMarketExchangeSchemaItem & exchangeSchemaName
                .Text = exchangeSchemaName
                .ImageIndex = GetExchangeSchemaActiveImageIndex(active)
                .SelectedImageIndex = GetExchangeSchemaActiveImageIndex(active)
            End With

            Exit For
        Next i

        SortChildNodes(parentNode)
    End Sub
#End Region

    ''' <summary>
    ''' Rebuilds the database branch from the local server. If Connect fails, the method exits and
    ''' the existing nodes stay. If the server is not Running, it requests a start and exits without
    ''' listing, so a later expand or "Обновить" is needed.
    ''' </summary>
    Public Sub BuildBasesList()
        Using servDmo As New Com.SqlDmoSqlServer
            With servDmo.Value
                .LoginSecure = True
                Try
                    .Connect(System.Environment.MachineName)
                Catch
                    Exit Sub
                End Try
                If .Status <> SQLDMO.SQLDMO_SVCSTATUS_TYPE.SQLDMOSvc_Running Then
                    Try
                        .Start(True)
                    Catch
                    End Try
                    Exit Sub
                End If

                ' Cleared only after a successful connect, so a failure never leaves an empty
                ' branch.
                Me.dbsListNode.Nodes.Clear()

                Dim backupIndex As Integer = 0
                ' SQL-DMO collections are 1-based, so the loop runs from 1 to Count.
                For i As Integer = 1 To .Databases.Count
                    If .Databases.Item(i).Name <> "msdb" AndAlso
                       .Databases.Item(i).Name <> "master" AndAlso
                       .Databases.Item(i).Name <> "model" AndAlso
                       .Databases.Item(i).Name <> "tempdb" AndAlso
                       .Databases.Item(i).Name <> "ReportServer" AndAlso
                       .Databases.Item(i).Name <> "ReportServerTempDB" Then
                        ' Runs for every listed user database each time the list is rebuilt.
                        Utils.RefreshMarketUserList(.Databases.Item(i).Name)
                        Dim oNode As TreeNode = Me.dbsListNode.Nodes.Add(.Databases.Item(i).Name)
                        ' backupIndex counts only listed databases and suffixes every child Name,
                        ' so a node's kind and database stay paired. For example, with master,
                        ' Shop, model and Stock, Shop gets BaseM0/Backup0 and Stock gets
                        ' BaseM1/Backup1. Every child's Tag repeats the database name.
                        oNode.Name = "BaseM" & CType(backupIndex, String)
                        oNode.Tag = .Databases.Item(i).Name
                        oNode.ImageIndex = 4
                        oNode.SelectedImageIndex = 4
                        Dim childNode As TreeNode = oNode.Nodes.Add("Сохранить")
                        childNode.Name = "Backup" & CType(backupIndex, String)
                        childNode.Tag = .Databases.Item(i).Name
                        childNode.ImageIndex = 14
                        childNode.SelectedImageIndex = 14
                        childNode = oNode.Nodes.Add("Отключить")
                        childNode.Name = "Detach" & CType(backupIndex, String)
                        childNode.Tag = .Databases.Item(i).Name
                        childNode.ImageIndex = 6
                        childNode.SelectedImageIndex = 6
                        childNode = oNode.Nodes.Add("Выполнить скрипт")
                        childNode.Name = "Query" & CType(backupIndex, String)
                        childNode.Tag = .Databases.Item(i).Name
                        childNode.ImageIndex = 13
                        childNode.SelectedImageIndex = 13
                        Dim pdaExchangeNode As TreeNode = oNode.Nodes.Add("Обмен с КПК")
                        pdaExchangeNode.Name = "PdaExchange" & CType(backupIndex, String)
                        pdaExchangeNode.Tag = .Databases.Item(i).Name
                        pdaExchangeNode.ImageIndex = 19
                        pdaExchangeNode.SelectedImageIndex = 19

                        Dim chicagoExchangeNode As TreeNode = oNode.Nodes.Add("Обмен с ""ST-Чикаго""")
                        chicagoExchangeNode.Name = "ChicagoExchange" & CType(backupIndex, String)
                        chicagoExchangeNode.Tag = .Databases.Item(i).Name
                        chicagoExchangeNode.ImageIndex = 19
                        chicagoExchangeNode.SelectedImageIndex = 19

                        Dim lordaDorNode As TreeNode = oNode.Nodes.Add("Обмен с ""ВЕДК""")
                        lordaDorNode.Name = "LordaDor" & CType(backupIndex, String)
                        lordaDorNode.Tag = .Databases.Item(i).Name
                        lordaDorNode.ImageIndex = 19
                        lordaDorNode.SelectedImageIndex = 19

                        Dim webMagazins As TreeNode = oNode.Nodes.Add("Веб магазины")
                        webMagazins.Name = NodeNameWebMagazins & CType(backupIndex, String)
                        webMagazins.Tag = .Databases.Item(i).Name
                        webMagazins.ImageIndex = 16
                        webMagazins.SelectedImageIndex = 16
                        ' Filled while the list node is built, then collapsed so that only the
                        ' task nodes show by default.
                        AddWebMagazins(webMagazins, .Databases.Item(i).Name)
                        webMagazins.Collapse()

                        Dim marketExchanges As TreeNode = oNode.Nodes.Add("Схемы обмена")
                        marketExchanges.Name = NodeNameMarketExchangeSchemas & CType(backupIndex, String)
                        marketExchanges.Tag = .Databases.Item(i).Name
                        marketExchanges.ImageIndex = 19
                        marketExchanges.SelectedImageIndex = 19
                        AddMarketExchangeSchemas(marketExchanges, .Databases.Item(i).Name)
                        marketExchanges.Collapse()

                        backupIndex += 1
                    End If
                Next i

                ' With no user databases, a "-" placeholder with no Name or Tag is added. The
                ' method then returns without expanding anything.
                If backupIndex = 0 Then
                    Dim sameNode As TreeNode = Me.dbsListNode.Nodes.Add("-")
                    sameNode.SelectedImageIndex = 4
                    sameNode.ImageIndex = 4
                    Exit Sub
                End If

            End With
        End Using

        ' Runs after the SQL-DMO object is released, and expands the first matching database.
        Me.ExpandMarketBaseNode(Me.dbsListNode.Nodes)
    End Sub

    ''' <summary>
    ''' Copies the children out, sorts them with TreeNodeNameComparer and re-adds them in order.
    ''' BeginUpdate and EndUpdate suppress repaints, and Finally guarantees EndUpdate even if
    ''' sorting throws. The parent must be attached to a TreeView, because its TreeView is used.
    ''' </summary>
    Private Shared Sub SortChildNodes(ByVal parent As TreeNode)
        With parent.TreeView
            Try
                .BeginUpdate()

                Dim childNodes As New List(Of TreeNode)(parent.Nodes.Count)
                For Each oldNode As TreeNode In parent.Nodes
                    childNodes.Add(oldNode)
                Next
                childNodes.Sort(New TreeNodeNameComparer)
                parent.Nodes.Clear()
                parent.Nodes.AddRange(childNodes.ToArray)
            Finally
                .EndUpdate()
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Rebuilds the menu for each right-click. Database nodes get detach and save items. List and
    ''' item nodes get add and delete items only when their database supports the feature.
    ''' "Обновить" is always last.
    ''' </summary>
    Private Sub CreateContextMenu(ByVal node As TreeNode)
        Dim nodeName As String = node.Name
        Me.ContextMenuStrip1.Items.Clear()
        Me.createNewWebMagazin = False
        Me.createNewMarketExchangeSchema = False
        If (nodeName.IndexOf("BaseM") <> -1) Then
            Me.ContextMenuStrip1.Items.Add("Отключить", Me.ImageList2.Images.Item(7))
            Me.ContextMenuStrip1.Items.Add("Сохранить", Me.ImageList2.Images.Item(4))
        ElseIf (nodeName.IndexOf(NodeNameWebMagazins) <> -1) OrElse (nodeName.IndexOf(NodeNameItemWebMagazin) <> -1) Then

            Dim parentOfWebMagazinsNode As TreeNode

            ' A list node's Tag is the database name (String), while an item's Tag is its integer
            ' id. This check therefore finds the node that holds the database name.
            If TypeOf node.Tag Is String Then
                parentOfWebMagazinsNode = node
            Else
                parentOfWebMagazinsNode = node.Parent
            End If

            Dim isWebMagazinSupported As Boolean
            Try
                ' Any exception from the support check counts as unsupported, which leaves only
                ' "Обновить" in the menu.
                isWebMagazinSupported = WebMagazin.IsWebMagazinSupported(DbUtils.CreateServiceConnectionString(CStr(parentOfWebMagazinsNode.Tag)))
            Catch ex As Exception
                isWebMagazinSupported = False
            End Try

            If isWebMagazinSupported Then
                Dim contexMenuItem As ToolStripItem
                contexMenuItem = Me.ContextMenuStrip1.Items.Add("Добавить Веб магазин...")
                ' The item Name repeats the node prefix because ItemClicked dispatches on
                ' e.ClickedItem.Name.
                contexMenuItem.Name = NodeNameWebMagazins
                contexMenuItem.Image = My.Resources.Resources.add
                contexMenuItem.Tag = 0

                If nodeName.IndexOf(NodeNameItemWebMagazin) <> -1 Then
                    Dim contexMenuItemEdit As ToolStripItem
                    contexMenuItemEdit = Me.ContextMenuStrip1.Items.Add("Удалить")
                    contexMenuItemEdit.Name = NodeNameItemWebMagazin
                    contexMenuItemEdit.Image = My.Resources.Resources.cross
                    contexMenuItemEdit.Tag = node.Tag
                End If
            End If
        ElseIf (nodeName.IndexOf(NodeNameMarketExchangeSchemas) <> -1) OrElse (nodeName.IndexOf(NodeNameMarketExchangeSchemaItem) <> -1) Then
            Dim parentOfMarketExchangesNode As TreeNode

            If TypeOf node.Tag Is String Then
                parentOfMarketExchangesNode = node
            Else
                parentOfMarketExchangesNode = node.Parent
            End If

            Dim isMarketExchangeSupported As Boolean
            Try
                isMarketExchangeSupported = MarketExchange.MarketExchangeSchema.IsSupported(DbUtils.CreateServiceConnectionString(CStr(parentOfMarketExchangesNode.Tag)))
            Catch ex As Exception
                isMarketExchangeSupported = False
            End Try

            If isMarketExchangeSupported Then
                Dim contexMenuItem As ToolStripItem
                contexMenuItem = Me.ContextMenuStrip1.Items.Add("Добавить Схему обмена...")
                contexMenuItem.Name = NodeNameMarketExchangeSchemas
                contexMenuItem.Image = My.Resources.Resources.add
                contexMenuItem.Tag = 0

                If nodeName.IndexOf(NodeNameMarketExchangeSchemaItem) <> -1 Then
                    Dim contexMenuItemEdit As ToolStripItem
                    contexMenuItemEdit = Me.ContextMenuStrip1.Items.Add("Удалить")
                    contexMenuItemEdit.Name = NodeNameMarketExchangeSchemaItem
                    contexMenuItemEdit.Image = My.Resources.Resources.cross
                    contexMenuItemEdit.Tag = node.Tag
                End If
            End If
        End If
        Me.ContextMenuStrip1.Items.Add("Обновить")
    End Sub

    ''' <summary>
    ''' Fills a web-shop list node from the database. When the feature is unsupported, it adds one
    ''' tooltip node with an empty Name, which no click or menu route matches. When loading fails,
    ''' it adds one plain error node. Otherwise it adds a node per shop.
    ''' </summary>
    Private Shared Sub AddWebMagazins(ByVal parentNode As TreeNode, ByVal baseName As String)
        Dim serviceConnectionString As String = Utils.BuildServiceConnectionString(System.Environment.MachineName, baseName)
        Dim isWebMagazinSupported As Boolean
        Try
            isWebMagazinSupported = WebMagazin.IsWebMagazinSupported(serviceConnectionString)
        Catch ex As Exception
            isWebMagazinSupported = False
        End Try
        If Not isWebMagazinSupported Then
            Dim errorNode As TreeNode = parentNode.Nodes.Add("Не поддерживаются")
            errorNode.Name = String.Empty
            errorNode.ImageIndex = 20
            errorNode.SelectedImageIndex = 20
            errorNode.ToolTipText = "Для поддержки веб магазинов," & vbCrLf & " требуется обновить Маркет"
            Exit Sub
        End If

        Dim webMagazins As IList(Of WebMagazin)
        webMagazins = Nothing

        Try
            webMagazins = WebMagazin.SelectAll(serviceConnectionString)
        Catch
            parentNode.Nodes.Add("Ошибка получения списка Веб магазинов")
            Exit Sub
        End Try

        For i As Integer = 0 To webMagazins.Count - 1
            Dim newNode As TreeNode = parentNode.Nodes.Add(webMagazins(i).Name)
            ' Loaded nodes use the bare prefix as their Name, while AddTreeNodeWebMagazin appends
            ' the shop name. Routing only tests for the prefix, so both forms work.
            newNode.Name = NodeNameItemWebMagazin
            newNode.ImageIndex = GetWebMagazinActiveImageIndex(webMagazins(i).Active)
            newNode.SelectedImageIndex = GetWebMagazinActiveImageIndex(webMagazins(i).Active)
            newNode.Tag = webMagazins(i).Cod
        Next i

        SortChildNodes(parentNode)
    End Sub

    ''' <summary>
    ''' Exchange-schema counterpart of AddWebMagazins. The node Tag holds the schema Id.
    ''' </summary>
    Private Shared Sub AddMarketExchangeSchemas(ByVal parentNode As TreeNode, ByVal baseName As String)
        Dim serviceConnectionString As String = Utils.BuildServiceConnectionString(System.Environment.MachineName, baseName)
        Dim isMarketExchangeSupported As Boolean
        Try
            isMarketExchangeSupported = MarketExchange.MarketExchangeSchema.IsSupported(serviceConnectionString)
        Catch ex As Exception
            isMarketExchangeSupported = False
        End Try
        If Not isMarketExchangeSupported Then
            Dim errorNode As TreeNode = parentNode.Nodes.Add("Не поддерживаются")
            errorNode.Name = String.Empty
            errorNode.ImageIndex = 22
            errorNode.SelectedImageIndex = 22
            errorNode.ToolTipText = "Для поддержки Схем обмена," & vbCrLf & " требуется обновить Маркет"
            Exit Sub
        End If

        Dim marketExchangeSchemas As IList(Of MarketExchange.MarketExchangeSchema)
        marketExchangeSchemas = Nothing

        Try
            marketExchangeSchemas = MarketExchange.MarketExchangeSchema.SelectAll(serviceConnectionString)
        Catch
            parentNode.Nodes.Add("Ошибка получения списка Схем обмена")
            Exit Sub
        End Try

        For i As Integer = 0 To marketExchangeSchemas.Count - 1
            Dim newNode As TreeNode = parentNode.Nodes.Add(marketExchangeSchemas(i).Name)
            newNode.Name = NodeNameMarketExchangeSchemaItem
            newNode.ImageIndex = GetExchangeSchemaActiveImageIndex(marketExchangeSchemas(i).Active)
            newNode.SelectedImageIndex = GetExchangeSchemaActiveImageIndex(marketExchangeSchemas(i).Active)
            newNode.Tag = marketExchangeSchemas(i).Id
        Next i

        SortChildNodes(parentNode)
    End Sub

    ''' <summary>
    ''' Chooses one database node to expand, using its Tag (the database name). The loop stops at
    ''' the first node whose name equals, starts with or contains "market", ignoring case. Since all
    ''' three tests imply "contains", list order decides: with OldMarketCopy before Market,
    ''' OldMarketCopy wins. If no node matches, the first node is used.
    ''' </summary>
    Private Sub ExpandMarketBaseNode(ByVal baseNode As TreeNodeCollection)
        If baseNode.Count <> 0 Then
            Dim marketNode As TreeNode = Nothing
            Dim nm As String = "market"
            For Each oNode As TreeNode In baseNode
                Dim s As String = CStr(oNode.Tag).ToLower
                If String.Compare(s, nm, True) = 0 Then
                    marketNode = oNode
                    Exit For
                ElseIf (s.StartsWith(nm, StringComparison.OrdinalIgnoreCase)) Then
                    marketNode = oNode
                    Exit For
                ElseIf (s.IndexOf(nm, StringComparison.OrdinalIgnoreCase) <> -1) Then
                    marketNode = oNode
                    Exit For
                End If
            Next
            If marketNode Is Nothing Then
                marketNode = baseNode.Item(0)
            End If

            Me.trvMenu.BeginUpdate()

            ' Expands every descendant, then collapses both list nodes again, so only their
            ' parent's task children stay open.
            marketNode.Expand()
            marketNode.ExpandAll()

            For Each oNode As TreeNode In marketNode.Nodes
                If oNode.Name.StartsWith(NodeNameWebMagazins) Then
                    oNode.Collapse()
                End If
                If oNode.Name.StartsWith(NodeNameMarketExchangeSchemas) Then
                    oNode.Collapse()
                End If
            Next

            Me.trvMenu.EndUpdate()
        End If
    End Sub

    ''' <summary>
    ''' Deletes a shop from the sync service and then from the database. isSyncServiceDeleted is
    ''' True only when the service client was created. If creation fails, the remote step is
    ''' skipped. If the remote Delete throws, the database row is kept and the method returns False.
    ''' </summary>
    Private Function DeleteWebMagazin(ByVal baseName As String, ByVal codWebMagazin As Integer) As Boolean
        Dim webMagazinSync As Remoting.WebMagazinSync.Client.WebMagazinService = Nothing
        Dim isSyncServiceDeleted As Boolean

        Try
            webMagazinSync = New Remoting.WebMagazinSync.Client.WebMagazinService
            isSyncServiceDeleted = True
        Catch ex As Exception
            isSyncServiceDeleted = False
        End Try

        Try
            If isSyncServiceDeleted Then
                webMagazinSync.Delete(baseName, codWebMagazin)
            End If
        Catch ex As Exception
            Dim message As String = String.Format("Не удалось удалить Веб магазин из службы 'Синхронизация Веб магазинов'" & _
                                                  ControlChars.NewLine & _
                           "Попробуйте перезапустить службу.")
            Me.ErrorBox(message, ex)
            Return False
        Finally
            ' The client is disposed on every path, including the early Return False.
            If webMagazinSync IsNot Nothing Then
                webMagazinSync.Dispose()
            End If
        End Try

        Try
            ' The database delete takes its id from the selected node's Tag rather than from
            ' codWebMagazin. Callers must therefore keep that node selected.
            WebMagazin.Delete(Utils.BuildServiceConnectionString(System.Environment.MachineName, baseName), CInt(Me.trvMenu.SelectedNode.Tag))
            Return True
        Catch ex As Exception
            Me.ErrorBox("Ошибка удаления Веб магазина", ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same two-stage deletion as DeleteWebMagazin, for an exchange schema. The service goes first,
    ''' and any failure there stops the database delete.
    ''' </summary>
    Private Function DeleteMarketExchangeSchema(ByVal baseName As String, ByVal schemaId As Integer) As Boolean
        Dim serviceSync As Remoting.MarketExchange.Client.MarketExchangeService = Nothing
        Dim isSyncServiceDeleted As Boolean

        Try
            serviceSync = New Remoting.MarketExchange.Client.MarketExchangeService
            isSyncServiceDeleted = True
        Catch ex As Exception
            isSyncServiceDeleted = False
        End Try

        Try
            If isSyncServiceDeleted Then
                serviceSync.Delete(baseName, schemaId)
            End If
        Catch ex As Exception
            Dim message As String = String.Format("Не удалось удалить Схему Обмена из службы 'Служба Обмена маркета'" & _
                                                  ControlChars.NewLine & _
                           "Попробуйте перезапустить службу.")
            Me.ErrorBox(message, ex)
            Return False
        Finally
            If serviceSync IsNot Nothing Then
                serviceSync.Dispose()
            End If
        End Try

        Try
            MarketExchange.MarketExchangeSchema.Delete(Utils.BuildServiceConnectionString(System.Environment.MachineName, baseName), CInt(Me.trvMenu.SelectedNode.Tag))
            Return True
        Catch ex As Exception
            Me.ErrorBox("Ошибка удаления Схемы обмена", ex)
            Return False
        End Try
    End Function

    Private Sub OpenRightForm(ByVal formName As String)
        OpenRightForm(formName, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Closes the current panel and, when the server is running, creates the form named by
    ''' formName. Fixed names are matched exactly. Any other name is matched by substring in a
    ''' series of independent Ifs, so a later match replaces an earlier one. Most branches copy a
    ''' node Tag into Conf.ActiveBaseName before constructing the form.
    ''' </summary>
    Private Sub OpenRightForm(ByVal formName As String, ByVal selectedNode As TreeNode, ByVal parentNode As TreeNode)
        SafeCloseRightForm()
        If Me.isServerStateRun = True Then
            Using New WaitCursor(Me)
                Dim isFullView As Boolean = False
                Select Case formName
                    Case "Attach"
                        rightForm = New AttachDbForm
                    Case "Restore"
                        rightForm = New RestoreDbForm
                    Case "Users"
                        rightForm = New Users
                    Case "main"
                        rightForm = New PlanDatabasesForm
                    Case "Services"
                        rightForm = New ServicesForm
                    Case "Analysis"
                        rightForm = New SqlServerAnalysis.AnalysisForm
                        isFullView = True
                    Case Else
                        If formName.IndexOf("BaseM") <> -1 Then
                            Conf.ActiveBaseName = CStr(selectedNode.Tag)
                            rightForm = New BaseInfo
                        End If
                        If formName.IndexOf("Backup") <> -1 Then
                            Conf.ActiveBaseName = CStr(selectedNode.Tag)
                            rightForm = New BackupDbForm
                        End If
                        If formName.IndexOf("Detach") <> -1 Then
                            Conf.ActiveBaseName = CStr(selectedNode.Tag)
                            rightForm = New DetachDbForm
                        End If
                        If formName.IndexOf("Query") <> -1 Then
                            Conf.ActiveBaseName = CStr(selectedNode.Tag)
                            rightForm = New script
                        End If
                        If formName.IndexOf("Users") <> -1 Then
                            rightForm = New Users
                        End If
                        ' A list node: it serves as its own parent and is opened with id 0. Among
                        ' the callers here, only the add menu item reaches this branch, because
                        ' left-clicks on list nodes pass "".
                        If (formName.IndexOf(NodeNameWebMagazins) <> -1) Then
                            Conf.ActiveBaseName = CStr(selectedNode.Tag)
                            parentNode = selectedNode
                            rightForm = New WebMagazinForm(parentNode, 0, Me.createNewWebMagazin)
                            Me.createNewWebMagazin = False
                        End If
                        ' An item node: the database name comes from the parent list node. The id
                        ' is 0 when creating and the node's Tag when editing.
                        If (formName.IndexOf(NodeNameItemWebMagazin) <> -1) Then
                            Conf.ActiveBaseName = CStr(parentNode.Tag)
                            Dim id As Integer = If(createNewWebMagazin, 0, CInt(selectedNode.Tag))
                            rightForm = New WebMagazinForm(parentNode, id, Me.createNewWebMagazin)
                            Me.createNewWebMagazin = False
                        End If

                        If (formName.IndexOf(NodeNameMarketExchangeSchemas) <> -1) Then
                            Conf.ActiveBaseName = CStr(selectedNode.Tag)
                            parentNode = selectedNode
                            rightForm = New MarketExchangeForm(parentNode, 0, Me.createNewMarketExchangeSchema)
                            Me.createNewMarketExchangeSchema = False
                        End If
                        If (formName.IndexOf(NodeNameMarketExchangeSchemaItem) <> -1) Then
                            Conf.ActiveBaseName = CStr(parentNode.Tag)
                            Dim id As Integer = If(createNewMarketExchangeSchema, 0, CInt(selectedNode.Tag))
                            rightForm = New MarketExchangeForm(parentNode, id, Me.createNewMarketExchangeSchema)
                            Me.createNewMarketExchangeSchema = False
                        End If

                        If (formName.IndexOf("PdaExchange") <> -1) Then
                            Conf.ActiveBaseName = CStr(selectedNode.Tag)
                            rightForm = New PdaExchangeForm()
                        End If

                        If (formName.IndexOf("ChicagoExchange") <> -1) Then
                            Conf.ActiveBaseName = CStr(selectedNode.Tag)
                            rightForm = New ChicagoExchangeForm()
                        End If

                        If (formName.IndexOf("LordaDor") <> -1) Then
                            Conf.ActiveBaseName = CStr(selectedNode.Tag)
                            rightForm = New LordaDorForm()
                        End If

                        If (formName.IndexOf("EgaisExchange") <> -1) Then
                            Conf.ActiveBaseName = CStr(selectedNode.Tag)
                            rightForm = New EgaisExchangeForm()
                            MsgBox("В стадии разработки.")
                        End If
                End Select

                ' An unmatched or empty formName ends here with no panel, and the previous one
                ' already closed.
                If rightForm Is Nothing Then Exit Sub

                docking.DockRightForm(rightForm)

                Try
                    With rightForm
                        ' Full-view panels keep their own border and size. All others are fixed at
                        ' RightFormMaxSize, scaled as the panel's controls were by its font: the
                        ' designers measured it at 6x13 (AutoScaleDimensions), Mono measures the
                        ' DejaVu Sans it takes for Microsoft Sans Serif 8.25 at 7x14.
                        If Not isFullView Then
                            .FormBorderStyle = Windows.Forms.FormBorderStyle.FixedToolWindow
                            .Size = Drawing.Size.Round(New SizeF(RightFormMaxSize.Width * .AutoScaleDimensions.Width / 6, RightFormMaxSize.Height * .AutoScaleDimensions.Height / 13))
                        End If
                        .ShowInTaskbar = False
                        AddOwnedForm(Me.rightForm)

                        .Location = New Point(Me.Right, Me.Top)
                        rightForm.Show()
                        rightForm.BringToFront()
                    End With
                Catch ex As System.Exception
                End Try
            End Using
        End If
    End Sub

    ''' <summary>
    ''' The Close and Dispose steps run only if the form is not yet disposed, but the field is
    ''' always reset to Nothing. Two full collections with finalizer waits follow, so the panel's
    ''' finalizers have run before the call returns.
    ''' </summary>
    Private Sub SafeCloseRightForm()
        If Me.rightForm IsNot Nothing Then
            If Not Me.rightForm.IsDisposed Then
                Me.rightForm.Close()
                Me.rightForm.Dispose()
                GC.Collect()
                GC.WaitForPendingFinalizers()
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End If
            Me.rightForm = Nothing
        End If
    End Sub

    Protected Overrides Sub CreateHandle()
        MyBase.CreateHandle()
    End Sub

#Region "NotifyIcon and ContextMenu"
    ''' <summary>
    ''' Creating and disposing an SqlDmoSqlServer serves as a probe for SQL-DMO availability; if it
    ''' fails, an error box is shown and False is returned. Otherwise the run and stop icons are
    ''' built, the icon and tray menu are set to the service state, and a balloon is shown if the
    ''' service is stopped.
    ''' </summary>
    Private Function SetupNotifyIcon() As Boolean
        Try
            Using servDmo As New Com.SqlDmoSqlServer
            End Using
        Catch ex As Exception
            Me.ErrorBox("Ошибка SQL-DMO, продолжение работы не возможно.", ex)
            Return False
        End Try
        Me._notifyIcon.BalloonTipIcon = ToolTipIcon.Info
        Me._notifyIcon.BalloonTipText = "Служба сохранения остановлена"
        Me._notifyIcon.BalloonTipTitle = "Служба сохранения Маркета остановлена"
        Dim bmp As Bitmap = CType(Me._iconsState.Images.Item(0), Bitmap)
        Me._runIcon = Icon.FromHandle(bmp.GetHicon)
        bmp = CType(Me._iconsState.Images(1), Bitmap)
        Me._stopIcon = System.Drawing.Icon.FromHandle(bmp.GetHicon)
        If GV.BackupService.RunState Then
            Me._notifyIcon.Icon = Me._runIcon
            ' Tray menu item 1 is enabled only while the service is stopped, and item 2 only while
            ' it runs.
            Me._notifyContextMenu.Items.Item(1).Enabled = False
            Me._notifyContextMenu.Items.Item(2).Enabled = True
            Me._notifyIcon.Text = "Служба сохранения запущена"
        Else
            Me._notifyIcon.Icon = Me._stopIcon
            Me._notifyContextMenu.Items.Item(2).Enabled = False
            Me._notifyContextMenu.Items.Item(1).Enabled = True
            Me._notifyIcon.Text = "Служба сохранения остановлена"
        End If
        UpdateIconState()
        If GV.BackupService.RunState = False Then
            Me._notifyIcon.ShowBalloonTip(200)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Repeats the state mapping from SetupNotifyIcon. The state timer calls it every few seconds,
    ''' so the tray follows service changes made elsewhere.
    ''' </summary>
    Private Sub UpdateIconState()
        If GV.BackupService.RunState Then
            Me._notifyIcon.Icon = Me._runIcon
            Me._notifyContextMenu.Items.Item(1).Enabled = False
            Me._notifyContextMenu.Items.Item(2).Enabled = True
            Me._notifyIcon.Text = "Служба сохранения запущена"
        Else
            Me._notifyIcon.Icon = Me._stopIcon
            Me._notifyContextMenu.Items.Item(2).Enabled = False
            Me._notifyContextMenu.Items.Item(1).Enabled = True
            Me._notifyIcon.Text = "Служба сохранения остановлена"
        End If
    End Sub

    ''' <summary>
    ''' Restores the window from hidden or minimized. SetForegroundWindow then brings it in front of
    ''' other applications.
    ''' </summary>
    Private Sub ShowForm()
        Me.Visible = True
        Me.WindowState = FormWindowState.Normal
        MyBase.Show()
        Utils.SetForegroundWindow(Me.Handle)
    End Sub

    <System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.LinkDemand, Flags:=System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode)> _
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' &HA1 is the Windows non-client left-button-down message, and &H14 is the close-button
        ' hit-test code. Pressing the caption's close button therefore hides the menu, resets the
        ' selection and closes the panel, while the app stays in the tray.
        If m.Msg = &HA1 And m.WParam = New System.IntPtr(&H14) Then
            Me.trvMenu.SelectedNode = Me.trvMenu.Nodes(0)
            SafeCloseRightForm()
            Me.Hide()
        Else
            MyBase.WndProc(m)
        End If
    End Sub

    Private Sub _notifyContextMenu_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles _notifyContextMenu.Opening
    End Sub

    ''' <summary>
    ''' Its signature matches the application framework's StartupNextInstance event, so when it is
    ''' attached there, a second launch shows this window instead of starting another instance.
    ''' </summary>
    Public Sub StartupNextInstanceHandler(ByVal StartupEventHandler As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupNextInstanceEventArgs)
        ShowForm()
    End Sub
#End Region
End Class
