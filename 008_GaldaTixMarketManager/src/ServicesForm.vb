' A window that lists market services, obtained through a .NET Remoting IPC proxy, and lets the
' user start, stop, restart and configure them; it also shows matching event-log entries in a
' grid. On load it connects, fills the list view and stores each remote IService in its item's
' Tag, and every start, stop and state action reads the Tag of the first selected item. The Call*
' helpers wrap each remote call, so a failure comes back as a True result and a message rather
' than an exception. The events tab reloads the grid each time it is shown, and one floating
' properties form is created on first use and reused afterwards. Closing the form unbinds the grid
' and drops the Tags and the proxy reference.
Imports GaldaTix.MarketService.Remoting
Imports System.ComponentModel

Public Class ServicesForm
    ''' <summary>
    ''' Allowed event sources: LoadEvents shows an event-log entry only if its Source matches one of
    ''' these names.
    ''' </summary>
    Private ReadOnly GaldaTixServiceNameList As String() = New String() {"WebMagazinSync", "MarketBackup", "PdaExchange", "ChicagoExchange", "LordaDor", "MarketExchange"}
    ''' <summary>
    ''' Remote proxy, replaced on every InitRemoting call (so on every LoadServices) and set to
    ''' Nothing in DoneRemoting.
    ''' </summary>
    Private serviceManager As IServiceManager
    ''' <summary>
    ''' Backing store of bindingEventsList; LoadEvents edits it directly and then resets the
    ''' binding.
    ''' </summary>
    Dim eventList As List(Of EventEntryProxy)
    Dim bindingEventsList As BindingList(Of EventEntryProxy)
    ''' <summary>
    ''' Created on first use in ShowEventPropertiesForSelectedRow and reused. SelectEventAndLoad
    ''' dereferences it without a Nothing check, so PrevEvent and NextEvent need the form to exist
    ''' first.
    ''' </summary>
    Dim floatEventEntryForm As EventEntryPropertiesForm

    Public Sub New()
        InitializeComponent()
        eventList = New List(Of EventEntryProxy)
        ' The BindingList wraps eventList rather than copying it, so changes made straight to
        ' eventList reach the grid only after ResetBindings.
        bindingEventsList = New BindingList(Of EventEntryProxy)(eventList)
        With eventsDataGridView
            .DataSource = bindingEventsList
            .DataMember = Nothing
        End With
    End Sub

    ''' <summary>
    ''' Mono generates the columns again when the events tab shows the grid, with the settings
    ''' lost, so they are set after each binding.
    ''' </summary>
    Private Sub eventsDataGridView_DataBindingComplete(ByVal sender As Object, ByVal e As DataGridViewBindingCompleteEventArgs) Handles eventsDataGridView.DataBindingComplete
        With eventsDataGridView
            ' The generated columns are found by their EventEntryProxy property: Mono names them
            ' by DisplayName.
            For Each column As DataGridViewColumn In .Columns
                Select Case column.DataPropertyName
                    Case "ImageType"
                        column.HeaderText = String.Empty
                        ' The icon column gets an empty header and a 32-pixel width.
                        column.Width = 32
                    Case "EventMessage"
                        ' The message column takes the width left over by the other columns.
                        column.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                End Select
            Next
            ' Columns whose own AutoSizeMode is NotSet inherit this grid-wide mode; the message
            ' column keeps the Fill set above.
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells
        End With
    End Sub

    Private Sub ServicesForm_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' The grid is detached before the list is cleared, so the emptied list is not shown
        ' through it.
        eventsDataGridView.DataSource = Nothing
        bindingEventsList.Clear()
        ' Releases the item Tags and the proxy after the grid has been unbound.
        DoneRemoting()
    End Sub

    Private Sub ServicesForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The first load passes False as the refresh flag; the refresh menu item passes True.
        LoadServices(False)
    End Sub


    Private Function InitRemoting() As Boolean
        Try
            ' Activator.GetObject only builds a proxy and does not contact the server, so the
            ' trial property read below is what makes a missing server fail here instead of on
            ' first use.
            serviceManager = DirectCast( _
                Activator.GetObject(GetType(IServiceManager), "ipc://GaldaTix.MarketServices/ServiceManager"), _
                IServiceManager)
            'делаем пробное обращение, чтобы убедиться, что все хорошо
            Dim [try] = serviceManager.MaxFailureCount
            Return True
        Catch ex As Exception
            ' On failure the caller gets False and returns before touching the list, so the
            ' previous items stay as they were.
            Utils.Forms.FormExtension.ErrorBox(Me, "Не могу подключиться к службам Маркета", ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Clears every item's Tag, so the list no longer holds remote IService references, then drops
    ''' the proxy. Any exception is swallowed, because this runs while the form is closing.
    ''' </summary>
    Private Sub DoneRemoting()
        Try
            For Each item As ListViewItem In servicesListView.Items
                'заодно фикс пока только от диспозишн
                item.Tag = Nothing
            Next
            serviceManager = Nothing
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Reconnects, then rebuilds the list. Returns False in three cases: the connection fails (list
    ''' untouched), the user declines to continue after a parameter error (list partly built), or an
    ''' exception occurs (list cleared). Every path after BeginUpdate calls EndUpdate.
    ''' </summary>
    Private Function LoadServices(ByVal refresh As Boolean) As Boolean
        If Not InitRemoting() Then
            Return False
        End If

        servicesListView.BeginUpdate()
        ' The list is cleared before the services are fetched, so if GetServices throws, the list
        ' stays empty.
        servicesListView.Items.Clear()

        Try
            Dim serviceList = serviceManager.GetServices(refresh)

            For Each service In serviceList
                Dim name = String.Empty
                Dim running = False
                Dim description = String.Empty
                ' The start type is read outside GetServiceParams; an exception here lands in the
                ' outer Catch and aborts the whole load.
                Dim startType = service.ServiceConfig.StartType
                ' Starts as True; GetServiceParams changes it only when a parameter fails.
                Dim canContinue = True

                ' True means a parameter failed. If the user chose to continue, this service is
                ' skipped and gets no item; otherwise loading stops with the services added so
                ' far. For example, if the second of three services fails and the user answers
                ' Yes, only the first and third appear.
                If GetServiceParams(service, name, running, description, canContinue) = True Then
                    If (Not canContinue) Then
                        servicesListView.EndUpdate()
                        Return False
                    End If
                Else
                    Dim item = servicesListView.Items.Add(name)
                    item.SubItems.Add(ServiceRunningToText(running))
                    item.SubItems.Add(ServiceStartTypeToText(startType))
                    item.SubItems.Add(description)
                    ' The start, stop, state and properties actions all cast this Tag back to
                    ' IService.
                    item.Tag = service
                End If
            Next

            If servicesListView.Items.Count <> 0 Then
                ' Selecting the first item raises servicesListView_SelectedIndexChanged, which
                ' queries that service's state and sets the buttons.
                servicesListView.Items(0).Selected = True
            End If
        Catch ex As Exception
            servicesListView.EndUpdate()
            Utils.Forms.FormExtension.ErrorBox(Me, "Не могу получить список служб", ex)
            Return False
        End Try

        servicesListView.EndUpdate()

        Return True
    End Function

    ' Возвращает True, если получить какой-либо параметр не удалось.
    Private Function GetServiceParams(ByVal service As IService, ByRef name As String, _
              ByRef running As Boolean, ByRef description As String, ByRef canContinue As Boolean) As Boolean

        ' Holds the result of the last call made. Because the loop leaves on the first failure,
        ' True names the failing parameter in the prompt, and only the ByRef values fetched before
        ' it are filled.
        Dim result As Boolean
        Dim errorMessage As String

        ' These labels are both the Select Case keys and the text shown in the prompt, so a label
        ' and its Case must change together.
        Dim paramNamesArray() As String = New String() {"Имя", "Состояние", "Описание"}
        For Each paramStr As String In paramNamesArray
            errorMessage = String.Empty

            Select Case paramStr
                Case "Имя"
                    result = CallServiceParamName(service, name, errorMessage)
                    Exit Select

                Case "Состояние"
                    result = CallServiceParamRunning(service, running, errorMessage)
                    Exit Select

                Case "Описание"
                    result = CallServiceParamDescription(service, description, errorMessage)
                    Exit Select
            End Select

            ' On the first failure the remaining parameters are not fetched. canContinue is set
            ' only on this path; on success the caller's value stays as it was.
            If result = True Then
                Dim message = String.Format("Не могу получить параметр '{0}'." & vbNewLine & "{1}" & vbNewLine + " Продолжить построение списка служб?", paramStr, errorMessage)
                canContinue = (Utils.Forms.FormExtension.AskBoxYesNo(Me, message) = System.Windows.Forms.DialogResult.Yes)
                Exit For
            End If
        Next

        Return result
    End Function

#Region " Call Service "

    ''' <summary>Возвращает True, если вызов не удался.</summary>
    Friend Shared Function AnalizeServiceCallResult(ByVal callResult As IServiceResult, ByRef errorMessage As String) As Boolean
        ' Success clears the message and returns False; a timeout or an exception returns True
        ' with text. If none of the three holds, no Return runs, and Visual Basic returns the
        ' default False, leaving errorMessage as the caller set it.
        If callResult.IsSuccess Then
            errorMessage = String.Empty
            Return False
        ElseIf callResult.IsTimeout Then
            errorMessage = "Превышение интервала ожидания ответа от службы"
            Return True
        ElseIf (Not callResult.Exception Is Nothing) Then
            errorMessage = "Ошибка вызова:" + callResult.Exception.ToString
            Return True
        End If
    End Function

    ''' <summary>Возвращает True, если вызов не удался.</summary>
    Private Shared Function CallServiceParamName(ByVal service As IService, ByRef name As String, ByRef errorMessage As String) As Boolean
        ' Exceptions raised by the call itself, such as a broken remoting channel, are caught and
        ' reported as a failure with ex.Message, so callers check only the Boolean.
        errorMessage = String.Empty
        Dim result = False
        Try
            result = AnalizeServiceCallResult(service.GetName(name), errorMessage)
        Catch ex As Exception
            result = True
            errorMessage = ex.Message
        End Try
        Return result
    End Function

    ''' <summary>Возвращает True, если вызов не удался.</summary>
    Friend Shared Function CallServiceParamRunning(ByVal service As IService, ByRef running As Boolean, ByRef errorMessage As String) As Boolean
        errorMessage = String.Empty
        Dim result = False
        Try
            result = AnalizeServiceCallResult(service.GetRunning(running), errorMessage)
        Catch ex As Exception
            result = True
            errorMessage = ex.Message
        End Try
        Return result
    End Function

    ''' <summary>Возвращает True, если вызов не удался.</summary>
    Private Shared Function CallServiceParamDescription(ByVal service As IService, ByRef description As String, ByRef errorMessage As String) As Boolean
        errorMessage = String.Empty
        Dim result = False
        Try
            result = AnalizeServiceCallResult(service.GetDescription(description), errorMessage)
        Catch ex As Exception
            result = True
            errorMessage = ex.Message
        End Try
        Return result
    End Function

    ''' <summary>Возвращает True, если вызов не удался.</summary>
    Private Shared Function CallServiceStart(ByVal service As IService, ByRef returnValue As Boolean, ByRef errorMessage As String) As Boolean
        errorMessage = String.Empty
        Dim result = False
        Try
            result = AnalizeServiceCallResult(service.Start(returnValue), errorMessage)
        Catch ex As Exception
            result = True
            errorMessage = ex.Message
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Same convention: True means the call failed, and errorMessage says why.
    ''' </summary>
    Private Shared Function CallServiceStop(ByVal service As IService, ByRef errorMessage As String) As Boolean
        errorMessage = String.Empty
        Dim result = False
        Try
            result = AnalizeServiceCallResult(service.Stop, errorMessage)
        Catch ex As Exception
            result = True
            errorMessage = ex.Message
        End Try
        Return result
    End Function

#End Region

#Region " Start/Stop/Restart/Properties "

    ''' <summary>
    ''' Re-reads the running state of the first selected item and writes it to the state column. It
    ''' needs a selected item, which its callers check. Toggling Selected off and on raises
    ''' SelectedIndexChanged again, so the buttons follow the new state.
    ''' </summary>
    Private Sub UpdateSelectedServiceState()
        Dim state As Boolean
        Dim errorMessage As String

        Dim listViewItem = servicesListView.SelectedItems(0)

        If CallServiceParamRunning(CType(listViewItem.Tag, IService), state, errorMessage) Then
            ' The error box belongs to the form's owner here, not to this form.
            Utils.Forms.FormExtension.ErrorBox(Me.Owner, errorMessage)
            Return
        End If

        ' всегда отображаем правильное значение state
        listViewItem.SubItems(stateColumnHeader.Index).Text = ServiceRunningToText(state)

        listViewItem.Selected = False
        listViewItem.Selected = True

        listViewItem = Nothing
    End Sub

    Private Sub StartServiceInternal()
        If servicesListView.SelectedItems.Count = 0 Then Return

        ' Starts the service, then refreshes its row, whether or not the start succeeded.
        StartService(Me, CType(servicesListView.SelectedItems(0).Tag, IService))
        UpdateSelectedServiceState()
    End Sub

    ''' <summary>
    ''' Shared and taking an owner window, so other forms can start a service without this list. Two
    ''' failures are reported: the remote call failing, or the call succeeding but the service
    ''' returning False.
    ''' </summary>
    Friend Shared Sub StartService(ByVal owner As IWin32Window, ByVal service As IService)

        Dim returnValue As Boolean
        Dim errorMessage As String

        If CallServiceStart(service, returnValue, errorMessage) Then
            Utils.Forms.FormExtension.ErrorBox(owner, errorMessage)
            Return
        ElseIf returnValue = False Then
            Utils.Forms.FormExtension.ErrorBox(owner, "Ошибка запуска службы")
        End If
    End Sub

    Private Sub StopServiceInternal()
        If servicesListView.SelectedItems.Count = 0 Then Return

        StopService(Me, CType(servicesListView.SelectedItems(0).Tag, IService))
        UpdateSelectedServiceState()
    End Sub
    ''' <summary>
    ''' Shared counterpart of StartService; the only failure reported is the remote call itself
    ''' failing.
    ''' </summary>
    Friend Shared Sub StopService(ByVal owner As IWin32Window, ByVal service As IService)
        Dim errorMessage As String

        If CallServiceStop(service, errorMessage) Then
            Utils.Forms.FormExtension.ErrorBox(owner, errorMessage)
        End If
    End Sub

    ''' <summary>
    ''' StopServiceInternal already refreshes the row, so the state is read twice after the stop and
    ''' twice after the start. The 500 ms pause separates the stop from the start. A failed stop
    ''' shows its error, and the start is still attempted.
    ''' </summary>
    Private Sub RestartService()
        If servicesListView.SelectedItems.Count = 0 Then Return

        StopServiceInternal()
        UpdateSelectedServiceState()
        System.Threading.Thread.Sleep(500)
        StartServiceInternal()
        UpdateSelectedServiceState()
    End Sub

    Private Sub PropertiesService()
        If servicesListView.SelectedItems.Count = 0 Then Return

        Dim listViewItem = servicesListView.SelectedItems(0)
        Dim service = CType(listViewItem.Tag, IService)

        ' Name and description come from the list columns as loaded, not from a new remote call.
        Dim serviceName = listViewItem.SubItems(nameColumnHeader.Index).Text
        Dim serviceDescription = listViewItem.SubItems(descriptionColumnHeader.Index).Text
        Using dlg As ServicePropertiesForm = New ServicePropertiesForm(service, serviceName, serviceDescription)
            If dlg.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                Try
                    ' Only after OK is the start type re-read from ServiceConfig and written to
                    ' its column. An exchange failure shows an error without closing anything.
                    listViewItem.SubItems(startTypeColumnHeader.Index).Text = ServiceStartTypeToText(service.ServiceConfig.StartType)
                Catch ex As Exception
                    Dim errorMessage = String.Format("Ошибка обмена со службой {0}", listViewItem.SubItems(nameColumnHeader.Index).Text)
                    Utils.Forms.FormExtension.ErrorBox(Me, errorMessage, ex)
                End Try
            End If
            ' Runs whether or not the dialog was confirmed, so the state column and the buttons
            ' reflect any change made inside it.
            UpdateSelectedServiceState()
            listViewItem.Selected = False
            listViewItem.Selected = True
        End Using

        listViewItem = Nothing
    End Sub

    ''' <summary>
    ''' Maps Automatic and Manual to their labels; any other value gets the unknown-value text.
    ''' </summary>
    Private Shared Function ServiceStartTypeToText(ByVal startType As ServiceStartType) As String
        Select Case startType
            Case ServiceStartType.Automatic
                Return "Авто"
            Case ServiceStartType.Manual
                Return "Вручную"
            Case Else
                Return "Неизвестное значение"
        End Select
    End Function

    Friend Shared Function ServiceRunningToText(ByVal running As Boolean) As String
        If running Then
            Return "Работает"
        Else
            Return "Остановлена"
        End If
    End Function

#End Region

    Private Sub InitEventsTabPage()
        LoadEvents()
    End Sub

    ''' <summary>
    ''' Rebuilds eventList with change notifications off. The Finally block turns them back on and
    ''' calls ResetBindings, so the grid rebinds once, even after an error. That rebinding raises
    ''' DataBindingComplete, which reapplies the column settings. The sort uses EventEntryProxy's
    ''' own ordering.
    ''' </summary>
    Private Sub LoadEvents()
        Using New Utils.Forms.WaitCursor(Me)
            Try
                bindingEventsList.RaiseListChangedEvents = False
                eventList.Clear()
                For Each entry As EventLogEntry In servicesEventLog.Entries
                    Dim source = entry.Source
                    ' A source must equal one of GaldaTixServiceNameList exactly, compared
                    ' case-sensitively, or the entry is left out.
                    If Array.Exists(GaldaTixServiceNameList, Function(s) source.CompareTo(s) = 0) Then
                        eventList.Add(New EventEntryProxy(entry))
                    End If
                Next
                eventList.Sort()
            Finally
                bindingEventsList.RaiseListChangedEvents = True
                bindingEventsList.ResetBindings()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Needs a selected row. On the first row it does nothing.
    ''' </summary>
    Friend Sub PrevEvent()
        Dim selectedRowIndex = eventsDataGridView.SelectedRows(0).Index
        If selectedRowIndex = 0 Then
            Return
        End If
        SelectEventAndLoad(selectedRowIndex - 1)
    End Sub

    ''' <summary>
    ''' On the last row it does nothing, so stepping stops at the ends of the list.
    ''' </summary>
    Friend Sub NextEvent()
        Dim selectedRowIndex = eventsDataGridView.SelectedRows(0).Index
        If selectedRowIndex = eventsDataGridView.Rows.Count - 1 Then
            Return
        End If
        SelectEventAndLoad(selectedRowIndex + 1)
    End Sub


    ''' <summary>
    ''' Selects the row, scrolls it into view and loads it into the floating form.
    ''' DisplayedRowCount(False) counts only fully visible rows. A row above the view becomes the
    ''' first visible row. A row below the view scrolls the grid down by one, which is enough for
    ''' the single steps that PrevEvent and NextEvent make. For example, with rows 10–14 shown,
    ''' index 15 gives a first row of 11, and index 9 gives 9.
    ''' </summary>
    Private Sub SelectEventAndLoad(ByVal index As Integer)
        'удостоверимся, что строка видима в окне грида
        eventsDataGridView.Rows(index).Selected = True
        Dim displayedRowCount = eventsDataGridView.DisplayedRowCount(False)
        Dim firstDisplayedScrollingRowIndex = eventsDataGridView.FirstDisplayedScrollingRowIndex
        If index < firstDisplayedScrollingRowIndex Then
            firstDisplayedScrollingRowIndex = index
        ElseIf index >= (firstDisplayedScrollingRowIndex + displayedRowCount) Then
            firstDisplayedScrollingRowIndex = firstDisplayedScrollingRowIndex + 1
        End If
        'After the DataGridView has scrolled, the value of the FirstDisplayedScrollingRowIndex is updated to the row that was scrolled into view.
        eventsDataGridView.FirstDisplayedScrollingRowIndex = firstDisplayedScrollingRowIndex
        floatEventEntryForm.EventEntry = DirectCast(eventsDataGridView.SelectedRows(0).DataBoundItem, EventEntryProxy)
    End Sub

    ''' <summary>
    ''' Shows the floating form for the selected row, creating it once and reusing it afterwards.
    ''' </summary>
    Private Sub ShowEventPropertiesForSelectedRow()
        If eventsDataGridView.SelectedRows.Count = 0 Then
            Return
        End If

        Dim eventEntry = DirectCast(eventsDataGridView.SelectedRows(0).DataBoundItem, EventEntryProxy)
        If floatEventEntryForm Is Nothing Then
            floatEventEntryForm = New EventEntryPropertiesForm(Me)
        End If
        floatEventEntryForm.EventEntry = eventEntry
        floatEventEntryForm.Show(Me)
    End Sub

    Private Sub servicesListView_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles servicesListView.SelectedIndexChanged
        ' The buttons are disabled first, so they stay disabled when nothing is selected or the
        ' state query fails.
        startServiceButton.Enabled = False
        stopServiceButton.Enabled = False
        restartServiceButton.Enabled = False

        If servicesListView.SelectedItems.Count = 0 Then Return

        Dim running As Boolean
        Dim errorMessage As String

        If CallServiceParamRunning(CType(servicesListView.SelectedItems(0).Tag, IService), running, errorMessage) Then
            Utils.Forms.FormExtension.ErrorBox(Me, errorMessage)
            Return
        End If

        ' Start is enabled only for a stopped service; stop and restart only for a running one.
        startServiceButton.Enabled = Not running
        stopServiceButton.Enabled = running
        restartServiceButton.Enabled = running
    End Sub

#Region " Contex Menu "

    Private Sub serviceContextMenuStrip_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles serviceContextMenuStrip.Opening
        startServiceToolStripMenuItem.Enabled = False
        stopServiceToolStripMenuItem.Enabled = False
        restartServiceToolStripMenuItem.Enabled = False
        ' Refresh stays enabled even with no selection. Properties is enabled only after a state
        ' query succeeds.
        refreshServicesToolStripMenuItem.Enabled = True
        propertiesServiceToolStripMenuItem.Enabled = False

        If servicesListView.SelectedItems.Count = 0 Then Return

        Dim listViewItem = servicesListView.SelectedItems(0)

        Dim running As Boolean
        Dim errorMessage As String

        If CallServiceParamRunning(CType(listViewItem.Tag, IService), running, errorMessage) Then
            Utils.Forms.FormExtension.ErrorBox(Me, errorMessage)
            Return
        End If

        startServiceToolStripMenuItem.Enabled = Not running
        stopServiceToolStripMenuItem.Enabled = running
        restartServiceToolStripMenuItem.Enabled = running
        propertiesServiceToolStripMenuItem.Enabled = True
    End Sub

    Private Sub startServiceToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles startServiceToolStripMenuItem.Click
        StartServiceInternal()
    End Sub

    Private Sub stopServiceToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles stopServiceToolStripMenuItem.Click
        StopServiceInternal()
    End Sub

    Private Sub restartServiceToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles restartServiceToolStripMenuItem.Click
        RestartService()
    End Sub

    Private Sub refreshServicesToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles refreshServicesToolStripMenuItem.Click
        LoadServices(True)
    End Sub

    Private Sub propertiesServiceToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles propertiesServiceToolStripMenuItem.Click
        PropertiesService()
    End Sub

#End Region

    Private Sub startServiceButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles startServiceButton.Click
        StartServiceInternal()
    End Sub

    Private Sub stopServiceButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles stopServiceButton.Click
        StopServiceInternal()
    End Sub

    Private Sub restartServiceButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles restartServiceButton.Click
        RestartService()
    End Sub

    Private Sub servicesListView_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles servicesListView.DoubleClick
        PropertiesService()
    End Sub

    Private Sub servicesTabControl_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles servicesTabControl.SelectedIndexChanged
        ' The events are reloaded every time this tab is shown. Leaving the tab hides the floating
        ' form but keeps it for reuse.
        If servicesTabControl.SelectedTab.Equals(eventsTabPage) Then
            InitEventsTabPage()
        Else
            If Not floatEventEntryForm Is Nothing Then
                floatEventEntryForm.Hide()
            End If
        End If
    End Sub

    Private Sub eventsDataGridView_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles eventsDataGridView.DoubleClick
        ShowEventPropertiesForSelectedRow()
    End Sub

    Private Sub refreshEventsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles refreshEventsToolStripMenuItem.Click
        ' The floating form is hidden because the row it shows may not exist after the reload.
        If Not floatEventEntryForm Is Nothing Then
            floatEventEntryForm.Hide()
        End If
        LoadEvents()
    End Sub

    Private Sub eventPropertiesToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles eventPropertiesToolStripMenuItem.Click
        ShowEventPropertiesForSelectedRow()
    End Sub


    Private Sub eventsDataGridView_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles eventsDataGridView.MouseDown
        ' Any mouse press on the grid hides the floating form.
        If Not floatEventEntryForm Is Nothing Then
            floatEventEntryForm.Hide()
        End If

        If e.Button = System.Windows.Forms.MouseButtons.Right Then
            Dim hitInfo = eventsDataGridView.HitTest(e.X, e.Y)
            ' RowIndex is -1 when the click is on a header or an empty area, so Properties is
            ' disabled there.
            eventPropertiesToolStripMenuItem.Enabled = hitInfo.RowIndex <> -1

            If eventPropertiesToolStripMenuItem.Enabled Then
                ' A right click selects the row under the cursor, so the context menu's Properties
                ' acts on that row.
                eventsDataGridView.Rows(hitInfo.RowIndex).Selected = True
            End If
        End If
    End Sub

End Class
