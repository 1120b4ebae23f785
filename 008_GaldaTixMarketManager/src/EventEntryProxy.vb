' Turns event-log entries into fixed, display-ready rows. The constructor copies each entry's
' fields once and works out a formatted date, a Russian type label and an icon. The public
' properties' DisplayName attributes supply the column headings, and the image column's heading is
' empty. Friend properties give category, instance id and shorter date and time strings to other
' code. CompareTo sorts newest first. A separate TypeConverter maps entry types to the same labels
' and back.
Imports System.ComponentModel
Imports System.Globalization

Public Class EventEntryProxy
    Implements IComparable(Of EventEntryProxy)

    ''' <summary>
    ''' Loaded from resources once for the whole type, so every row with the same kind of icon
    ''' refers to the same Bitmap.
    ''' </summary>
    Private Shared ReadOnly InformationImage As Bitmap = My.Resources.Information
    Private Shared ReadOnly CriticalErrorImage As Bitmap = My.Resources.CriticalError
    Private Shared ReadOnly WarningImage As Bitmap = My.Resources.Warning

    Private ReadOnly timeGeneratedValue As DateTime
    Private ReadOnly dateStringValue As String
    Private ReadOnly eventTypeValue As EventLogEntryType
    Private ReadOnly imageTypeValue As Bitmap
    Private ReadOnly textTypeValue As String
    Private ReadOnly sourceValue As String
    Private ReadOnly messageValue As String
    Private ReadOnly categoryValue As String
    Private ReadOnly instanceIdValue As Long

    Public Sub New(ByVal entry As EventLogEntry)
        If entry Is Nothing Then
            Throw New ArgumentNullException("entry")
        End If

        timeGeneratedValue = entry.TimeGenerated

        ' The pattern gives two-digit day and month, a four-digit year, then 24-hour time, joined
        ' by dots and colons. The string is built once here, not on each read.
        dateStringValue = entry.TimeGenerated.ToString("dd.MM.yyyy HH:mm:ss")
        eventTypeValue = entry.EntryType
        ' The icon and label are chosen once by the shared mappers below and kept for the life of
        ' the row.
        imageTypeValue = EventTypeToImage(entry.EntryType)
        textTypeValue = EventTypeToText(entry.EntryType)
        sourceValue = entry.Source
        messageValue = entry.Message
        categoryValue = entry.Category
        instanceIdValue = entry.InstanceId
    End Sub

    <DisplayName("")> _
    Public ReadOnly Property ImageType() As Bitmap
        Get
            Return imageTypeValue
        End Get
    End Property

    <DisplayName("Тип")> _
    Public ReadOnly Property EventType() As String
        Get
            Return textTypeValue
        End Get
    End Property

    <DisplayName("Дата")> _
    Public ReadOnly Property EventDate() As String
        Get
            Return dateStringValue
        End Get
    End Property

    <DisplayName("Источник")> _
    Public ReadOnly Property EventSource() As String
        Get
            Return sourceValue
        End Get
    End Property

    <DisplayName("Описание")> _
    Public ReadOnly Property EventMessage() As String
        Get
            Return messageValue
        End Get
    End Property

    Friend ReadOnly Property Category() As String
        Get
            Return categoryValue
        End Get
    End Property

    ''' <summary>
    ''' Unlike EventDate, this is formatted on every read and uses dots between the hours, minutes
    ''' and seconds.
    ''' </summary>
    Friend ReadOnly Property TimeString() As String
        Get
            Return timeGeneratedValue.ToString("HH.mm.ss")
        End Get
    End Property

    Friend ReadOnly Property DateString() As String
        Get
            ' Uses a two-digit year, so it is shorter than the EventDate column text.
            Return timeGeneratedValue.ToString("dd.MM.yy")
        End Get
    End Property

    Friend ReadOnly Property InstanceId() As Long
        Get
            Return instanceIdValue
        End Get
    End Property

    ''' <summary>
    ''' Any enum value not listed here, including zero, gets the "unknown" label.
    ''' </summary>
    Private Shared Function EventTypeToText(ByVal eventType As EventLogEntryType) As String
        Select Case eventType
            Case EventLogEntryType.Information
                Return "Уведомление"
            Case EventLogEntryType.Error
                Return "Ошибка"
            Case EventLogEntryType.Warning
                Return "Предупреждение"
            Case EventLogEntryType.SuccessAudit
                Return "Аудит успехов"
            Case EventLogEntryType.FailureAudit
                Return "Аудит отказов"
            Case Else
                Return "Неизвестный"
        End Select
    End Function

    ''' <summary>
    ''' The two audit types reuse the information and error icons. Unlisted values get the warning
    ''' icon.
    ''' </summary>
    Private Shared Function EventTypeToImage(ByVal eventType As EventLogEntryType) As Bitmap
        Select Case eventType
            Case EventLogEntryType.Information
                Return InformationImage
            Case EventLogEntryType.Error
                Return CriticalErrorImage
            Case EventLogEntryType.Warning
                Return WarningImage
            Case EventLogEntryType.SuccessAudit
                Return InformationImage
            Case EventLogEntryType.FailureAudit
                Return CriticalErrorImage
            Case Else
                Return WarningImage
        End Select
    End Function

    Public Function CompareTo(ByVal other As EventEntryProxy) As Integer Implements IComparable(Of EventEntryProxy).CompareTo
        ' A missing other makes this row sort before it.
        If other Is Nothing Then Return -1

        Dim res As Integer

        ' The comparison is reversed, with other compared against this, so an ascending sort lists
        ' the latest entries first. For example, if this row is at 10:00 and other is at 09:00,
        ' the result is negative and this row comes first.
        res = other.timeGeneratedValue.CompareTo(timeGeneratedValue)
        If res <> 0 Then Return res

        ' When times are equal, the larger enum value comes first. FailureAudit (16) sorts before
        ' Information (4), which sorts before Error (1).
        res = other.eventTypeValue.CompareTo(eventTypeValue)
        If res <> 0 Then Return res

        ' The final tie-break is source text, also in descending order.
        Return other.sourceValue.CompareTo(sourceValue)
    End Function
End Class

''' <summary>
''' Converts between EventLogEntryType and the same Russian labels that EventTypeToText produces.
''' </summary>
Public Class EventLogEntryTypeConverter
    Inherits TypeConverter

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Returns a label string for any destinationType. The culture argument is not used.
    ''' </summary>
    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object, ByVal destinationType As Type) As Object
        Select Case CType(value, EventLogEntryType)
            Case EventLogEntryType.Information
                Return "Уведомление"
            Case EventLogEntryType.Error
                Return "Ошибка"
            Case EventLogEntryType.Warning
                Return "Предупреждение"
            Case EventLogEntryType.SuccessAudit
                Return "Аудит успехов"
            Case EventLogEntryType.FailureAudit
                Return "Аудит отказов"
            Case Else
                Return "Неизвестный"
        End Select
    End Function

    ''' <summary>
    ''' Text that matches no label, including the "unknown" label, comes back as Information. An
    ''' unknown type therefore does not survive a round trip.
    ''' </summary>
    Public Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object) As Object
        Dim s As String = CStr(value)

        Select Case s
            Case "Уведомление"
                Return EventLogEntryType.Information
            Case "Ошибка"
                Return EventLogEntryType.Error
            Case "Предупреждение"
                Return EventLogEntryType.Warning
            Case "Аудит успехов"
                Return EventLogEntryType.SuccessAudit
            Case "Аудит отказов"
                Return EventLogEntryType.FailureAudit
            Case Else
                Return EventLogEntryType.Information
        End Select
    End Function
End Class
