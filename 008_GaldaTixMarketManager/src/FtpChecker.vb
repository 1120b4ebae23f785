' Checks a shop's FTP settings by handing out check steps, and each step writes its progress to a
' log from DoWork. MoveNext yields an FtpCheckConnect step first. Later steps come only from the
' NextStep field of the FtpCheckState that the checker and its steps share, and enumeration ends
' once that field is Nothing. The connect step lists the FTP root with the shop's login and logs
' each entry it receives.
Imports GaldaTix.Utils.Logging
Imports GaldaTix.Utils
Imports System.Net
Imports System
Imports System.Text
Imports System.IO

''' <summary>
''' Steps through FTP checks for one shop. State is created by Reset, or by the first MoveNext when
''' Reset has not run.
''' </summary>
Public Class FtpChecker
    Implements IChecker

#Region "Public Method"

    <CLSCompliant(False)> _
    Public Sub New(ByVal magazin As GaldaTix.Utils.WebMagazin)
        Me.magazine = magazin
    End Sub

#End Region

#Region "Enumerator"

    ''' <summary>
    ''' This is Nothing before the first MoveNext and after Reset.
    ''' </summary>
    Public ReadOnly Property Current() As ICheckerStep Implements System.Collections.Generic.IEnumerator(Of ICheckerStep).Current
        Get
            Return currentValue
        End Get
    End Property

    Private ReadOnly Property IEnumerator_Current() As Object Implements System.Collections.IEnumerator.Current
        Get
            Return Me.Current
        End Get
    End Property

    Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
      ' A Nothing currentValue marks a fresh pass, so the first call yields the connect step. That
      ' step reuses the state from Reset when there is one.
      If currentValue Is Nothing Then
        If Me.state Is Nothing Then Me.state = New FtpCheckState(Me.Magazine)
        currentValue = New FtpCheckConnect(Me.state)
        Return True
      End If
      ' Past the first step, enumeration goes on only while the shared state names a next step.
      ' FtpCheckConnect never sets one.
      If Me.state.NextStep Is Nothing Then Return False
      currentValue = Me.state.NextStep
      Return True
    End Function

    Public Sub Reset() Implements System.Collections.IEnumerator.Reset
      ' A new state discards any NextStep and Request left by the previous pass, so the next
      ' MoveNext starts again from the connect step.
      Me.state = New FtpCheckState(Me.Magazine)
      currentValue = Nothing
    End Sub

#End Region

#Region "IDisposable Support"

    Private disposedValue As Boolean ' To detect redundant calls


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IChecker.Dispose
      Dispose(True)
      GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Dim request As FtpWebRequest = state.Request
            End If
        End If
        Me.disposedValue = True
    End Sub

#End Region

#Region "Fields"

    Private ReadOnly magazine As GaldaTix.Utils.WebMagazin

#End Region

#Region "Checker"

    Private Class FtpCheckConnect
      Inherits FtpCheckStepBase

      Sub New(ByVal state As FtpCheckState)
        MyBase.New(state)
      End Sub

      Public Overrides Function DoWork(ByVal log As GaldaTix.Utils.Logging.ISimpleLog) As Boolean
        Dim url As String = Magazine.FtpUrl.ToLower()
        Dim sb As New System.Text.StringBuilder
        If Not url.StartsWith("ftp://") Then
          sb.Append("ftp://")
        End If
        sb.Append(Me.State.Magazin.FtpUrl)
        If Magazine.FtpPort <> 0 AndAlso Magazine.FtpPort <> 21 Then
          sb.Append(":").Append(Magazine.FtpPort)
        End If
        Dim request As FtpWebRequest = CType(FtpWebRequest.Create(sb.ToString()), FtpWebRequest)
        log.Write("Соединяюсь с ").Write(sb.ToString()).WriteLine(" ...")
        ' A wrong host, login or password makes GetResponse throw. DoWork therefore reports
        ' failure by throwing and only ever returns True itself.
        request.Method = WebRequestMethods.Ftp.ListDirectory
        request.Credentials = New NetworkCredential(Magazine.FtpLogin, Magazine.FtpPassword)
        Dim response As WebResponse = request.GetResponse()
        log.WriteLine("Получаю список файлов в корневой директории...")

        Dim files As String = String.Empty
        Using responseStream As Stream = response.GetResponseStream()
          Using memory As New MemoryStream
            CopyStream(responseStream, memory)
            ' GetBuffer returns the whole internal array, which can be longer than the data, so
            ' only memory.Length bytes are decoded. Any non-ASCII bytes in names decode as '?'.
            files = System.Text.ASCIIEncoding.ASCII.GetString(memory.GetBuffer(), 0, CInt(memory.Length))
            memory.Close()
            responseStream.Close()
          End Using
        End Using
        log.WriteLine("Список директорий и файлов:")
        ' Splitting on LF alone leaves a trailing CR on entries from CRLF listings. A final LF
        ' also produces an empty last entry, which is logged as well.
        For Each f As String In files.Split(vbLf)
          log.WriteLine(f)
        Next f
        log.WriteLine("Соединение успешно установлено.")
        Return True
      End Function

      ''' <summary>
      ''' Copies until Read returns 0 at the end of the stream. Each write uses the count actually
      ''' read, because Read may return fewer bytes than requested.
      ''' </summary>
      Private Shared Sub CopyStream(ByVal src As Stream, ByVal dst As Stream)
        Dim count As Integer = 4096
        Dim buffer() As Byte = New Byte(count) {}
        Dim rc As Integer = src.Read(buffer, 0, count)
        Do While rc <> 0
          dst.Write(buffer, 0, rc)
          rc = src.Read(buffer, 0, count)
        Loop
      End Sub

    End Class

    ''' <summary>
    ''' This object is shared by the checker and all of its steps. NextStep decides what MoveNext
    ''' yields next, and Request is a slot where a step can leave an FTP request for later steps.
    ''' </summary>
    Private Class FtpCheckState
      Public NextStep As FtpCheckStepBase
      Public Request As FtpWebRequest

      Public Sub New(ByVal magazin As GaldaTix.Utils.WebMagazin)
        Me.magazinValue = magazin
      End Sub

      Public ReadOnly Property Magazin() As GaldaTix.Utils.WebMagazin
        Get
          Return magazinValue
        End Get
      End Property

      Private ReadOnly magazinValue As GaldaTix.Utils.WebMagazin

    End Class

    Private state As FtpCheckState
    Private currentValue As FtpCheckStepBase

#End Region

#Region "Step"

    ''' <summary>
    ''' The base class for check steps. Magazine and Request go through State, so every step built
    ''' on one state sees the same shop and the same request.
    ''' </summary>
    Private MustInherit Class FtpCheckStepBase
      Implements ICheckerStep

      Public MustOverride Function DoWork(ByVal log As GaldaTix.Utils.Logging.ISimpleLog) As Boolean Implements ICheckerStep.DoWork

#Region "Property"

      Public Sub New(ByVal state As FtpCheckState)
        Me.stateValue = state
      End Sub

      Public ReadOnly Property State() As FtpCheckState
        Get
          Return stateValue
        End Get
      End Property

      Public ReadOnly Property Magazine() As GaldaTix.Utils.WebMagazin
        Get
          Return State.Magazin
        End Get
      End Property

      Public Property Request() As FtpWebRequest
        Get
          Return State.Request
        End Get
        Set(ByVal value As FtpWebRequest)
          State.Request = value
        End Set
      End Property

      Private stateValue As FtpCheckState

#End Region

    End Class

#End Region

  End Class
