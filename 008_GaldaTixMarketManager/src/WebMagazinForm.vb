' Holds the disposal routine and the shared state of a Windows Forms form whose designer-generated
' partial class declares these members. Dispose first calls UnbindComboBox, then releases the
' components container, and always calls the base Dispose. The fields hold default network ports,
' two default schedules, three filter name constants with matching code and saved-list fields,
' encryption data, and two binding lists.
Imports System.IO.Compression
Imports System.Windows.Forms.PictureBox
Imports System.IO.IsolatedStorage
Imports System.Security.Permissions
Imports MySql.Data.MySqlClient
Imports GaldaTix.Controls
Imports GaldaTix.MarketManager.TovarDataSet
Imports System.Data.SqlClient
Imports GaldaTix.Utils
Imports GaldaTix.Utils.Cryptography
Imports GaldaTix.Remoting.WebMagazinSync.Client
Imports CookComputing.XmlRpc
Imports System.ComponentModel
Imports GaldaTix.Remoting.WebMagazinSync

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class WebMagazinForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' UnbindComboBox runs even when disposing is False, so it also runs on the finalizer path,
        ' not only on an explicit Dispose.
        Try
            UnbindComboBox()
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Being in Finally, base disposal still happens if UnbindComboBox or
            ' components.Dispose throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents Label27 As Label
    Friend WithEvents Label26 As Label
    Friend WithEvents smtpSslEnabledCheckBox As CheckBox
    Friend WithEvents Label28 As Label
    Friend WithEvents webMagazinIdTextBox As TextBox

    Private Const BaseBadMarketUserMessage As String = "Не выбран 'Пользователь Маркета' на закладке 'Обмен данными'"

    ''' <summary>
    ''' These are the standard well-known ports for MySQL (3306), FTP (21) and SMTP (25).
    ''' </summary>
    Private Const DefaultMySqlPort As Integer = 3306
    Private Const DefaultFtpPort As Integer = 21
    Private Const DefaultSmtpPort As Integer = 25

    ''' <summary>
    ''' Shared ReadOnly fixes only the reference, so every form instance sees the same Schedule
    ''' object.
    ''' </summary>
    Private ReadOnly Shared DefaultImportSchedule As Schedule = New Schedule(New ScheduleTime(5), ScheduleTime.Zero, ScheduleTime.Zero, ScheduleDayOfWeek.EveryDay)
    ''' <summary>
    ''' 6 * 60 gives 360 in the first argument, against 5 for the import schedule; the other two
    ''' times are zero and both run every day.
    ''' </summary>
    Private ReadOnly Shared DefaultExportSchedule As Schedule = New Schedule(New ScheduleTime(6 * 60), ScheduleTime.Zero, ScheduleTime.Zero, ScheduleDayOfWeek.EveryDay)

    Private parentNode As TreeNode

    Private cod As Integer
    Private createNew As Boolean

    Private menuForm As menu

    Private haveChangesValue As Boolean
    Private inControlsUpdate As Boolean

    Private refernceMagazin As WebMagazin

    Private marketUsers As BindingList(Of MarketUser)
    Private marketPrices As BindingList(Of Price)

    Private mySqlPasswordBeforeChange As String
    Private ftpPasswordBeforeChange As String

    ''' <summary>
    ''' Each constant is a dot-separated category name.
    ''' </summary>
    Private Const FilterTovar As String = "Веб магазин.По товару"
    Private Const FilterClient As String = "Веб магазин.По партнеру"
    Private Const FilterStore As String = "Веб магазин.По складам"

    Private codFilterTovar As Integer
    Private codFilterClient As Integer
    Private codFilterStore As Integer

    Private savedFilterTovar As BindingList(Of Filter)
    Private savedFilterClient As BindingList(Of Filter)
    Private savedFilterStore As BindingList(Of Filter)

    Private toolTipControl As Control

    Private userKey As CryptData
    Private smtpKey As CryptData

    Private smtpPasswordBeforeChange As String
    Private currentMarketUser As Integer
    Private webMagazinService As WebMagazinService
End Class
