' Shows one service's settings (start type, three failure actions, failure-counter reset delay,
' restart delay) and its running state, lets the user edit them, and writes them back to the
' service. The constructor keeps the service's configuration in referenceConfig as the baseline.
' On Load, FillControls puts that baseline into the controls. Each later control change runs
' DetectChanges, which compares CurrentConfig, built from the controls, against the baseline and
' enables the apply button. The inControlUpdate flag stops change detection while code is filling
' the controls.
Imports GaldaTix.MarketService.Remoting
Imports GaldaTix.Utils.Forms

Public Class ServicePropertiesForm

    <CLSCompliant(False)> _
    Public Sub New(ByVal service As IService, ByVal serviceName As String, ByVal description As String)
        If service Is Nothing Then Throw New ArgumentNullException("service")
        If String.IsNullOrEmpty(serviceName) Then Throw New ArgumentNullException("serviceName")

        ' The flag is set around InitializeComponent so that value-changed events raised during
        ' designer setup do not reach DetectChanges before service and referenceConfig are
        ' assigned.
        inControlUpdate = True
        InitializeComponent()
        inControlUpdate = False

        Me.service = service
        ' Baseline for the whole dialog: FillControls loads it into the controls and DetectChanges
        ' compares against it; the field is never reassigned.
        referenceConfig = New ServiceConfigLocal(Me.service.ServiceConfig)

        Text = serviceName & " - свойства"

        nameLabel.Text = serviceName
        descriptionTextBox.Text = description
        serviceDllPathTextBox.Text = service.DllPath
    End Sub

    Private ReadOnly Property CurrentConfig() As ServiceConfigLocal
        Get
            ' RestartDelay comes from the spinner only when IsActiveResetDelay is true. For
            ' example, if no failure action is Restart, the baseline RestartDelay is used whatever
            ' the disabled spinner shows.
            Return New ServiceConfigLocal(CType(firstFailureActionComboBox.SelectedValue, ServiceFailureAction), _
                                          CType(secondFailureActionComboBox.SelectedValue, ServiceFailureAction), _
                                          CType(nextFailureActionComboBox.SelectedValue, ServiceFailureAction), _
                                          CInt(Me.resetFailureCounterDelayNumericUpDown.Value), _
                                          CInt(If(IsActiveResetDelay, Me.restartDelayNumericUpDown.Value, Me.referenceConfig.RestartDelay)), _
                                          CType(Me.startTypeComboBox.SelectedValue, ServiceStartType))
        End Get
    End Property

    Private Property HaveChanges() As Boolean
        Get
            Return haveChangesValue
        End Get
        Set(ByVal value As Boolean)
            ' The button state is touched only when the flag actually flips, so repeated
            ' DetectChanges calls with the same result do nothing.
            If value <> haveChangesValue Then
                haveChangesValue = value

                changeConfigButton.Enabled = haveChangesValue
            End If
        End Set
    End Property

    Private Sub ServicePropertiesForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' An OK result, set by the apply button, closes without asking. Otherwise, unsaved edits
        ' prompt: Yes closes as Cancel, and No sets e.Cancel so the form stays open.
        If DialogResult <> System.Windows.Forms.DialogResult.OK Then
            If HaveChanges Then
                If Me.AskBoxYesNo("Не сохранять изменения настроек службы?") = System.Windows.Forms.DialogResult.Yes Then
                    DialogResult = System.Windows.Forms.DialogResult.Cancel
                Else
                    e.Cancel = True
                End If
            End If
        End If
    End Sub

    Private Sub ServicePropertiesForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' If the running state cannot be read, the dialog closes as soon as it loads.
        If FillControls() = False Then Me.Close()
    End Sub

    Private Function FillControls() As Boolean
        ' Filling the combo boxes and spinners raises value-changed events; the flag keeps those
        ' from calling DetectChanges.
        inControlUpdate = True

        Me.changeConfigButton.Enabled = False

        LoadEnumToComboBox(startTypeComboBox, GetType(ServiceStartType))
        Me.startTypeComboBox.SelectedValue = referenceConfig.StartType

        LoadEnumToComboBox(firstFailureActionComboBox, GetType(ServiceFailureAction))
        Me.firstFailureActionComboBox.SelectedValue = referenceConfig.FirstFailureAction

        LoadEnumToComboBox(secondFailureActionComboBox, GetType(ServiceFailureAction))
        Me.secondFailureActionComboBox.SelectedValue = referenceConfig.SecondFailureAction

        LoadEnumToComboBox(nextFailureActionComboBox, GetType(ServiceFailureAction))
        Me.nextFailureActionComboBox.SelectedValue = referenceConfig.NextFailureAction

        Me.resetFailureCounterDelayNumericUpDown.Value = referenceConfig.ResetFailureCounterDelay
        Me.restartDelayNumericUpDown.Value = referenceConfig.RestartDelay

        Dim result As Boolean = UpdateServiceState()
        ' The flag must be cleared before UpdateResetDelay, because IsActiveResetDelay returns
        ' False while it is set and the spinner would always end up disabled.
        inControlUpdate = False
        UpdateResetDelay()

        Return result
    End Function

    ''' <summary>
    ''' Returns the negation of the failure flag from CallServiceParamRunning, and updates the label
    ''' only when that call reports success.
    ''' </summary>
    Private Function UpdateServiceState() As Boolean
        Dim funcError As String = String.Empty
        Dim callFailed As Boolean
        Try
            Dim isRunning As Boolean = False
            callFailed = ServicesForm.CallServiceParamRunning(service, isRunning, funcError)
            If callFailed = False Then
                Me.serviceStateLabel.Text = ServicesForm.ServiceRunningToText(isRunning)
            End If
        Catch ex As Exception
            Me.ErrorBox("Не могу получить состояние сервиса.", ex)
        End Try
        Return Not callFailed
    End Function

    ''' <summary>
    ''' Checks fields in order and stops at the first difference. RestartDelay counts only when some
    ''' failure action is Restart, which matches how CurrentConfig builds it.
    ''' </summary>
    Private Sub DetectChanges()
        Dim changed As Boolean = False
        If referenceConfig.FirstFailureAction <> CurrentConfig.FirstFailureAction Then
            changed = True
        ElseIf referenceConfig.SecondFailureAction <> CurrentConfig.SecondFailureAction Then
            changed = True
        ElseIf referenceConfig.NextFailureAction <> CurrentConfig.NextFailureAction Then
            changed = True
        ElseIf referenceConfig.ResetFailureCounterDelay <> CurrentConfig.ResetFailureCounterDelay Then
            changed = True
        ElseIf IsActiveResetDelay AndAlso referenceConfig.RestartDelay <> CurrentConfig.RestartDelay Then
            changed = True
        ElseIf referenceConfig.StartType <> CurrentConfig.StartType Then
            changed = True
        End If

        HaveChanges = changed
    End Sub

    Private ReadOnly Property IsActiveResetDelay() As Boolean
        Get
            ' True only outside programmatic updates and when at least one of the three
            ' failure-action boxes selects Restart.
            Return Not inControlUpdate AndAlso (CInt(firstFailureActionComboBox.SelectedValue) = ServiceFailureAction.Restart _
                    OrElse CInt(secondFailureActionComboBox.SelectedValue) = ServiceFailureAction.Restart _
                    OrElse CInt(nextFailureActionComboBox.SelectedValue) = ServiceFailureAction.Restart)
        End Get
    End Property

    Private Sub UpdateResetDelay()
        restartDelayNumericUpDown.Enabled = IsActiveResetDelay()
    End Sub

    Private Sub FailureActionComboBox_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles firstFailureActionComboBox.SelectedValueChanged, secondFailureActionComboBox.SelectedValueChanged, nextFailureActionComboBox.SelectedValueChanged
        ' This runs even during FillControls, where it disables the spinner; FillControls calls it
        ' again once the flag is cleared.
        UpdateResetDelay()

        If Not inControlUpdate Then DetectChanges()
    End Sub

    ''' <summary>
    ''' One handler is shared by the start-type box and both delay spinners.
    ''' </summary>
    Private Sub startTypeComboBox_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles startTypeComboBox.SelectedValueChanged, resetFailureCounterDelayNumericUpDown.ValueChanged, restartDelayNumericUpDown.ValueChanged
        If Not inControlUpdate Then DetectChanges()
    End Sub

    Private Sub changeConfigButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles changeConfigButton.Click
        If Me.AskBoxYesNo("Изменить настройки службы?") = System.Windows.Forms.DialogResult.Yes Then
            Try
                Dim config As ServiceConfigLocal = CurrentConfig
                ' Each field of CurrentConfig is assigned onto the IServiceConfig returned by
                ' service.ServiceConfig.
                Dim newconfig As IServiceConfig = service.ServiceConfig

                newconfig.FirstFailureAction = config.FirstFailureAction
                newconfig.SecondFailureAction = config.SecondFailureAction
                newconfig.NextFailureAction = config.NextFailureAction
                newconfig.ResetFailureCounterDelay = config.ResetFailureCounterDelay
                newconfig.RestartDelay = config.RestartDelay
                newconfig.StartType = config.StartType

                ' Setting OK before Close lets FormClosing skip the discard prompt. If an
                ' assignment throws, the error is shown and the dialog stays open.
                DialogResult = System.Windows.Forms.DialogResult.OK
                Me.Close()
            Catch ex As Exception
                Me.ErrorBox("Не удалось изменить настройки службы.", ex)
            End Try
        End If
    End Sub

    Private Sub cancelChangesButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cancelChangesButton.Click
        Me.Close()
    End Sub

    Private Sub startServiceButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles startServiceButton.Click
        ServicesForm.StartService(Me, service)
        ' Refreshes the state label after the start request; its return value is ignored here.
        UpdateServiceState()
    End Sub

    Private Sub stopServiceButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles stopServiceButton.Click
        ServicesForm.StopService(Me, service)
        ' Refreshes the state label after the stop request.
        UpdateServiceState()
    End Sub

    Private ReadOnly service As IService
    Private ReadOnly referenceConfig As ServiceConfigLocal
    ''' <summary>
    ''' Backing field for HaveChanges; it is changed only through the property setter, so the apply
    ''' button stays in step with it.
    ''' </summary>
    Private haveChangesValue As Boolean
    ''' <summary>
    ''' True while code, not the user, is changing control values.
    ''' </summary>
    Private inControlUpdate As Boolean
End Class
