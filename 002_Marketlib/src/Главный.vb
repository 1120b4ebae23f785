' Shared helpers for the application's database work, built around one module-level SqlConnection
' (cnn) and a process code (spid) that every caller passes in. Each database helper runs its
' command on cnn, so cnn must be assigned and open before any of them is called;
' Заполнить_DataSource is the exception, because the data adapter opens a closed connection
' itself. Error handling differs by helper. Some let exceptions reach the caller. Some swallow
' errors with On Error Resume Next. Others route errors through Вопрос_при_ошибке, where Retry
' re-runs the failing statement and Cancel returns the default value. The filter helpers wrap
' stored procedures keyed by spid, and Содержание_фильтра_с_возвратом_количества_строк also
' refreshes the shared print_filter string. The rest covers a permission check, gradient painting
' for forms and a lookup of the window under the cursor through user32.
Option Explicit On

Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Data
Imports System.Windows.Forms


Module Главный

    Dim m_GradientBrush As LinearGradientBrush
    Dim m_rectangle As Rectangle
    Dim i As Integer

    ''' <summary>
    ''' Single connection shared by every query helper below. SqlClient requires it to be open
    ''' before ExecuteNonQuery, ExecuteScalar or ExecuteReader runs on it.
    ''' </summary>
    Public cnn As SqlConnection
    ''' <summary>
    ''' Form_spid multiplies a window handle by 100 and adds this value to it.
    ''' </summary>
    Public spid As Integer 'старший код для всех процессов. передаваемый от Пользователей

    ''' <summary>
    ''' Left-hand colour of the horizontal gradient in Градиент_в_форме. Until it is assigned, the
    ''' gradient starts from the Color structure's default value.
    ''' </summary>
    Public Market_Green_Color As Color

    'передача фильтра в печать
    Public print_filter As String

    '******************************************************************************
    '* Работа с объектами
    '******************************************************************************

    Declare Function SetCursorPos Lib "user32" (ByVal x As Long, ByVal y As Long) As Long
    ''' <summary>
    ''' Returns the handle of the window that contains the given screen point. The handle is
    ''' declared as a 32-bit Integer.
    ''' </summary>
    Declare Function WindowFromPoint Lib "user32" (ByVal xPoint As Integer, ByVal yPoint As Integer) As Integer
    ''' <summary>
    ''' Fills the POINTAPI passed by reference with the cursor position in screen coordinates.
    ''' </summary>
    Public Declare Function GetCursorPos Lib "user32" (ByRef lpPoint As POINTAPI) As Integer

    ''' <summary>
    ''' Copies at most cch characters of the window's title into the StringBuilder and returns the
    ''' number of characters copied. The builder's capacity must be at least cch.
    ''' </summary>
    Public Declare Auto Function GetWindowText Lib "user32" (ByVal hWnd As Integer, ByVal lpString As System.Text.StringBuilder, ByVal cch As Integer) As Integer

    ''' <summary>
    ''' Two consecutive 32-bit integers, the layout GetCursorPos writes into.
    ''' </summary>
    Public Structure POINTAPI
        Public x As Integer
        Public y As Integer
    End Structure

    ''' <summary>
    ''' Module-level buffer that each call to Дескриптор_окна_под_курсором overwrites.
    ''' </summary>
    Dim pt As POINTAPI

    ''' <summary>
    ''' Reads the cursor position into pt, then asks which window lies under that point. The result
    ''' of GetCursorPos is not checked, so if that call fails, pt keeps the coordinates from the
    ''' previous call.
    ''' </summary>
    Function Дескриптор_окна_под_курсором() As Integer
        GetCursorPos(pt)
        Дескриптор_окна_под_курсором = WindowFromPoint(pt.x, pt.y)
    End Function

    ''' <summary>
    ''' Reads the current Err object, shows its text and number in a Retry/Cancel box, and returns
    ''' the button pressed as vbRetry or vbCancel. It is meaningful only inside an active On Error
    ''' handler. Callers then use Resume on Retry to run the failed statement again.
    ''' </summary>
    Function Вопрос_при_ошибке() As Integer

        Dim str As String

        Select Case Err.Number

            ' Error number 5 gets a fixed message instead of Err.Description.
            Case 5
                str = "Ошибка времени выполнения запроса."

            Case Else
                str = Err.Description

        End Select

        Вопрос_при_ошибке = MsgBox(str & "(" & Err.Number.ToString & ")", MsgBoxStyle.RetryCancel)

    End Function

    '******************************************************************************
    '* конец Работа с объектами
    '******************************************************************************


    '******************************************************************************
    '* Определение spid
    '******************************************************************************
    Public Function Form_spid(ByVal handle As Integer) As Integer

        ' The handle is widened to Int64 before multiplying, so handle*100 cannot overflow. For
        ' example, handle 1234 and spid 7 give 123407.
        Dim spid_handle As Int64
        spid_handle = handle
        spid_handle = spid_handle * 100 + Главный.spid

        ' Beyond the Integer range, only the last nine decimal digits are kept, and nine digits
        ' always fit. For example, handle 25000000 and spid 12 give 2500000012, which becomes
        ' 500000012.
        If spid_handle > 2147483647 Then
            Form_spid = CInt(Right(CStr(spid_handle), 9))
        Else
            ' Implicit narrowing from Int64; the value is already at most 2147483647 on the upper
            ' side.
            Form_spid = spid_handle
        End If

    End Function
    '******************************************************************************
    '* конец Определение spid
    '******************************************************************************

    '******************************************************************************
    '* Выполнение запросов
    '******************************************************************************
    Function Cmd_ExecuteNonQuery(ByVal strSQL As String) As Integer
        ' The local i hides the module field of the same name.
        Dim cmd As SqlCommand
        Dim i As Integer
        cmd = New SqlCommand(strSQL, cnn)
        ' Timeout in seconds for this statement only.
        cmd.CommandTimeout = 300
        Try
            i = cmd.ExecuteNonQuery()
        Finally
            cmd.Dispose()
        End Try
        cmd = Nothing
        ' Returns the row count from ExecuteNonQuery. If the call fails, its exception passes to the caller.
        Cmd_ExecuteNonQuery = i
    End Function
    '******************************************************************************
    '* конец Выполнение запросов
    '******************************************************************************

    Public Function SafeCastString(value As Object, Optional defaultValue As String = Nothing) As String
        ' DBNull becomes defaultValue (Nothing unless one is given); any other value goes through
        ' CStr. It is used for the nullable text columns in ФильтрАналитикаПолучитьЗначения.
        If Convert.IsDBNull(value) Then
            Return defaultValue
        Else
            Return CStr(value)
        End If
    End Function

    ''' <summary>
    ''' Returns the first column of the first row from the stored procedure. When no row comes back,
    ''' ExecuteScalar gives Nothing and CInt turns it into 0. A DBNull value makes CInt throw
    ''' InvalidCastException, which reaches the caller.
    ''' </summary>
    Public Function ФильтрКоличествоЗаписей(spid As Integer) As Integer
        Using cmd As SqlCommand = cnn.CreateCommand()
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "ФильтрКоличествоЗаписей"
            cmd.Parameters.AddWithValue("@spid", spid)

            Return CInt(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' Immutable holder for one row read by ФильтрАналитикаПолучитьЗначения. Every field is
    ''' ReadOnly and set once in the constructor, and each property returns its field unchanged.
    ''' </summary>
    Public Class ФильтрАналитикаЗначения

        Private ReadOnly кодЗаписиValue As Integer
        Private ReadOnly кодПроцессаValue As Integer
        Private ReadOnly кодАналитикиValue As Integer
        Private ReadOnly кодValue As Integer
        Private ReadOnly наименованиеValue As String
        Private ReadOnly знакValue As String
        Private ReadOnly значение1Value As String
        Private ReadOnly значение2Value As String
        Private ReadOnly кодСтадииВыполненияЗаказаValue As Integer
        Private ReadOnly ограниченияValue As Boolean

        ''' <summary>
        ''' Stores the arguments as given, with no validation. The string arguments may be Nothing.
        ''' </summary>
        Public Sub New(кодЗаписи As Integer _
                       , кодПроцесса As Integer _
                       , кодАналитики As Integer _
                       , код As Integer _
                       , наименование As String _
                       , знак As String _
                       , значение1 As String _
                       , значение2 As String _
                       , кодСтадииВыполненияЗаказа As Integer _
                       , ограничения As Boolean)
            кодЗаписиValue = кодЗаписи
            кодПроцессаValue = кодПроцесса
            кодАналитикиValue = кодАналитики
            кодValue = код
            наименованиеValue = наименование
            знакValue = знак
            значение1Value = значение1
            значение2Value = значение2
            кодСтадииВыполненияЗаказаValue = кодСтадииВыполненияЗаказа
            ограниченияValue = ограничения
        End Sub

        Public ReadOnly Property КодЗаписи As Integer
            Get
                Return кодЗаписиValue
            End Get
        End Property

        Public ReadOnly Property КодПроцесса As Integer
            Get
                Return кодПроцессаValue
            End Get
        End Property

        Public ReadOnly Property КодАналитики As Integer
            Get
                Return кодАналитикиValue
            End Get
        End Property

        Public ReadOnly Property Код As Integer
            Get
                Return кодValue
            End Get
        End Property

        Public ReadOnly Property Наименование As String
            Get
                Return наименованиеValue
            End Get
        End Property

        Public ReadOnly Property Знак As String
            Get
                Return знакValue
            End Get
        End Property

        Public ReadOnly Property Значение1 As String
            Get
                Return значение1Value
            End Get
        End Property

        Public ReadOnly Property Значение2 As String
            Get
                Return значение2Value
            End Get
        End Property

        Public ReadOnly Property КодСтадииВыполненияЗаказа As Integer
            Get
                Return кодСтадииВыполненияЗаказаValue
            End Get
        End Property

        Public ReadOnly Property Ограничения As Boolean
            Get
                Return ограниченияValue
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Calls the stored procedure for one spid and analytics code and builds a
    ''' ФильтрАналитикаЗначения from the first row, or returns Nothing when there is none, so
    ''' callers must test for Nothing. КодПроцесса and КодАналитики are copied from the arguments,
    ''' not read from the row. Text columns that may be DBNull go through SafeCastString. The
    ''' integer, Знак and Boolean columns use CInt, CStr and CBool, which throw on DBNull.
    ''' </summary>
    Public Function ФильтрАналитикаПолучитьЗначения(spid As Integer, кодАналитики As Integer) As ФильтрАналитикаЗначения
        Using cmd As SqlCommand = cnn.CreateCommand()
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "RS_ФильтрЗначенияАналитики"
            cmd.Parameters.AddWithValue("@spid", spid)
            cmd.Parameters.AddWithValue("@Код_аналитики", кодАналитики)
            ' SingleRow tells the provider that only the first row is needed; only that row is
            ' read.
            Using reader As SqlDataReader = cmd.ExecuteReader(CommandBehavior.SingleRow)
                If reader.Read() Then
                    Return New ФильтрАналитикаЗначения(CInt(reader("Код записи")) _
                                                      , spid _
                                                      , кодАналитики _
                                                      , CInt(reader("Код")) _
                                                      , SafeCastString(reader("Наименование")) _
                                                      , CStr(reader("Знак")) _
                                                      , SafeCastString(reader("Значение1")) _
                                                      , SafeCastString(reader("Значение2")) _
                                                      , CInt(reader("Код стадии выполнения заказа")) _
                                                      , CBool(reader("Ограничения")))
                Else
                    ' No matching row.
                    Return Nothing
                End If
            End Using
        End Using
    End Function

    '******************************************************************************
    '* Работа со строками. фильтрами аналитики
    '******************************************************************************

    Sub ФильтрДобавление(ByVal spid As Integer, _
                             ByVal кодАналитики As Integer, _
                             ByVal наименование As String)

        ' All four ФильтрДобавление overloads call the same procedure and differ only in which
        ' parameters they send. Each overload sends just its own parameters and omits every other
        ' one. A string argument that is Nothing leaves AddWithValue's parameter without a value,
        ' so it is treated as not supplied rather than as SQL NULL.
        Using CMD As SqlCommand = cnn.CreateCommand

            With CMD

                .CommandType = CommandType.StoredProcedure
                .CommandText = "Фильтр_Добавление_записи"
                .Parameters.AddWithValue("@spid", spid)
                .Parameters.AddWithValue("@Код_аналитики", кодАналитики)
                .Parameters.AddWithValue("@Наименование", наименование)
                .ExecuteNonQuery()

            End With

        End Using

    End Sub

    Sub ФильтрДобавление(ByVal spid As Integer, _
                             ByVal кодАналитики As Integer, _
                             ByVal наименование As String, _
                             ByVal знак As String)

        Using CMD As SqlCommand = cnn.CreateCommand

            With CMD

                .CommandType = CommandType.StoredProcedure
                .CommandText = "Фильтр_Добавление_записи"
                .Parameters.AddWithValue("@spid", spid)
                .Parameters.AddWithValue("@Код_аналитики", кодАналитики)
                .Parameters.AddWithValue("@Наименование", наименование)
                .Parameters.AddWithValue("@Знак", знак)
                .ExecuteNonQuery()

            End With

        End Using

    End Sub

    Sub ФильтрДобавление(ByVal spid As Integer, _
                             ByVal кодАналитики As Integer, _
                             ByVal код As Integer, _
                             ByVal знак As String)

        Using CMD As SqlCommand = cnn.CreateCommand

            With CMD

                .CommandType = CommandType.StoredProcedure
                .CommandText = "Фильтр_Добавление_записи"
                .Parameters.AddWithValue("@spid", spid)
                .Parameters.AddWithValue("@Код_аналитики", кодАналитики)
                .Parameters.AddWithValue("@Код", код)
                .Parameters.AddWithValue("@Знак", знак)
                .ExecuteNonQuery()

            End With

        End Using

    End Sub

    ''' <summary>
    ''' Range form: sends the sign with two bound values and no name or code.
    ''' </summary>
    Sub ФильтрДобавление(ByVal spid As Integer, _
                             ByVal кодАналитики As Integer, _
                             ByVal знак As String, _
                             ByVal значение1 As String, _
                             ByVal значение2 As String)

        Using CMD As SqlCommand = cnn.CreateCommand

            With CMD

                .CommandType = CommandType.StoredProcedure
                .CommandText = "Фильтр_Добавление_записи"
                .Parameters.AddWithValue("@spid", spid)
                .Parameters.AddWithValue("@Код_аналитики", кодАналитики)
                .Parameters.AddWithValue("@Знак", знак)
                .Parameters.AddWithValue("@Значение1", значение1)
                .Parameters.AddWithValue("@Значение2", значение2)
                .ExecuteNonQuery()

            End With

        End Using

    End Sub

    Sub ФильтрУдаление(ByVal spid As Integer)

        Using CMD As SqlCommand = cnn.CreateCommand

            With CMD

                .CommandType = CommandType.StoredProcedure
                .CommandText = "Удаление_фильтра"
                .Parameters.AddWithValue("@spid", spid)
                .ExecuteNonQuery()

            End With

        End Using

    End Sub

    Sub ФильтрУдаление(ByVal spid As Integer, ByVal кодАналитики As Integer)

        Using CMD As SqlCommand = cnn.CreateCommand

            With CMD

                .CommandType = CommandType.StoredProcedure
                .CommandText = "Удаление_фильтра"
                .Parameters.AddWithValue("@spid", spid)
                .Parameters.AddWithValue("@Код_аналитики", кодАналитики)
                .ExecuteNonQuery()

            End With

        End Using

    End Sub

    '******************************************************************************
    '* конец Работа со строками. фильтрами аналитики
    '******************************************************************************

    '******************************************************************************
    '* Различные функции
    '******************************************************************************

    Sub Удаление_временной_таблицы(ByVal Таблица As String)

        ' Does nothing when the name is Nothing or empty. Otherwise it passes the name to the
        ' stored procedure as a VarChar(50) parameter.
        Dim cmd As New SqlCommand
        Dim prmObject As SqlParameter

        If Len(Таблица) > 0 Then
            With cmd
                ' From here to the end of the procedure every error is skipped silently, including
                ' a failed ExecuteNonQuery. The command is still disposed afterwards.
                On Error Resume Next
                .Connection = cnn
                .CommandTimeout = 360
                .CommandText = "Удаление_временной_таблицы"
                .CommandType = CommandType.StoredProcedure

                prmObject = .Parameters.Add("@Таблица", SqlDbType.VarChar, 50)
                prmObject.Direction = ParameterDirection.Input
                prmObject.Value = Таблица

                .ExecuteNonQuery()
                .Dispose()
            End With
        End If

    End Sub

    Sub Сохранение_и_очистка_фильтра(ByVal spid As Integer, ByVal form_name As String)

        ' Same pattern as Удаление_временной_таблицы: fixed parameter types, a 360-second timeout
        ' and On Error Resume Next, so failures never reach the caller.
        Dim cmd As New SqlCommand
        Dim prmObject As SqlParameter

        With cmd
            On Error Resume Next
            .Connection = cnn
            .CommandTimeout = 360
            .CommandText = "Фильтр_сохранение_и_очистка_tmp"
            .CommandType = CommandType.StoredProcedure

            prmObject = .Parameters.Add("@spid", SqlDbType.Int)
            prmObject.Direction = ParameterDirection.Input
            prmObject.Value = spid

            prmObject = .Parameters.Add("@Наименование_формы", SqlDbType.VarChar, 100)
            prmObject.Direction = ParameterDirection.Input
            prmObject.Value = form_name

            .ExecuteNonQuery()
            .Dispose()

        End With

    End Sub

    Function Содержание_фильтра_с_возвратом_количества_строк(ByVal spid As Integer) As Integer

        ' Runs RS_Содержание_фильтра with spid as input and six output parameters. It reads back
        ' two of them: the text goes into the module field print_filter and the row count is
        ' returned. Any code that reads print_filter depends on this call having run first.
        Dim cmd As New SqlCommand
        Dim prmObject As SqlParameter

        Dim Количество_строк As Integer

        With cmd
            ' Errors jump to Err_, which offers Retry or Cancel.
            On Error GoTo Err_
            .Connection = cnn
            .CommandTimeout = 360
            .CommandText = "RS_Содержание_фильтра"
            .CommandType = CommandType.StoredProcedure

            prmObject = .Parameters.Add("@spid", SqlDbType.Int)
            prmObject.Direction = ParameterDirection.Input
            prmObject.Value = spid

            ' Variable-length output parameters need an explicit Size. Returned text longer than
            ' 8000 characters cannot come back through this parameter.
            prmObject = .Parameters.Add("@Содержание", SqlDbType.VarChar, 8000)
            prmObject.Direction = ParameterDirection.Output

            prmObject = .Parameters.Add("@Количество_строк", SqlDbType.Int) 'выходной
            prmObject.Direction = ParameterDirection.Output

            prmObject = .Parameters.Add("@Наименование_аналитики", SqlDbType.VarChar, 100) 'выходной
            prmObject.Direction = ParameterDirection.Output

            prmObject = .Parameters.Add("@Код", SqlDbType.Int) 'выходной
            prmObject.Direction = ParameterDirection.Output

            prmObject = .Parameters.Add("@Количество_по_товарам", SqlDbType.Int) 'выходной
            prmObject.Direction = ParameterDirection.Output

            prmObject = .Parameters.Add("@Количество_по_партиям_товара", SqlDbType.Int) 'выходной
            prmObject.Direction = ParameterDirection.Output

            .ExecuteNonQuery()

            ' The output values are only available after ExecuteNonQuery has finished.
            print_filter = .Parameters("@Содержание").Value  'содержание фильтра

            Количество_строк = .Parameters("@Количество_строк").Value 'Количество строк в выделенных записях

            .Dispose()

        End With

        Содержание_фильтра_с_возвратом_количества_строк = Количество_строк

        ' Keeps the success path out of the handler below.
        Exit Function

Err_:
        ' On Retry, Resume runs the statement that raised again. On Cancel, the function ends
        ' before its result is assigned, so it returns 0.
        If Вопрос_при_ошибке() = vbRetry Then Resume

    End Function

    ''' <summary>
    ''' Fills a DataSet from any SQL text, with a 3000-second timeout, and hands the first table
    ''' back through the ByRef argument. On Cancel in the error prompt, DataSource keeps the value
    ''' it had. When the SQL returns no result set, Tables(0) raises an error that goes through the
    ''' same prompt.
    ''' </summary>
    Sub Заполнить_DataSource(ByRef DataSource As Object, ByVal strSQL As String)

        On Error GoTo Err_

        Dim objCommand As SqlCommand = New SqlCommand(strSQL, cnn)
        objCommand.CommandTimeout = 3000
        Dim objAdapter As SqlDataAdapter = New SqlDataAdapter(objCommand)
        Dim objTable As DataSet = New DataSet

        ' Fill opens cnn if it is closed and closes it again afterwards. An already open
        ' connection is left open.
        objAdapter.Fill(objTable)

        objAdapter.Dispose()

        DataSource = objTable.Tables(0)

        objTable.Dispose()
        objCommand.Dispose()

        Exit Sub

Err_:
        If Вопрос_при_ошибке() = vbRetry Then Resume

    End Sub

    ''' <summary>
    ''' Returns an open reader, and the caller must close it. Without MARS, cnn cannot run another
    ''' command while a reader is open on it. Disposing the command does not close the reader.
    ''' Errors are not caught and reach the caller.
    ''' </summary>
    Function Заполнить_Reader(ByVal strSQL As String) As SqlDataReader

        Dim objCommand As SqlCommand = New SqlCommand(strSQL, cnn)
        objCommand.CommandTimeout = 3000

        Заполнить_Reader = objCommand.ExecuteReader()
        objCommand.Dispose()

    End Function

    '******************************************************************************
    '* конец Различные функции
    '******************************************************************************

    '******************************************************************************
    '* запросы - возвращаемые значения
    '******************************************************************************

    Function Запрос_Integer(ByVal strSQL As String) As Integer
        ' Runs SQL text and converts the first column of the first row to Integer by implicit
        ' conversion. For example, a COUNT returning 3 gives 3, and an empty result gives 0. A
        ' DBNull or non-numeric value raises an error that goes to the Retry/Cancel prompt, and
        ' Cancel returns 0.
        On Error GoTo Err_
        Dim sqlCmd As SqlCommand
        Dim id_parent As Integer

        sqlCmd = New SqlCommand(strSQL, cnn)

        With sqlCmd
            .CommandTimeout = 3000
            ' With Option Strict off, the Object from ExecuteScalar converts to Integer
            ' implicitly.
            id_parent = .ExecuteScalar()
            .Dispose()
        End With

        Запрос_Integer = id_parent

        Exit Function

Err_:
        If Вопрос_при_ошибке() = vbRetry Then Resume

        Exit Function

    End Function
    '******************************************************************************
    '* конец запросы - возвращаемые значения
    '******************************************************************************

    '******************************************************************************
    '* Рисование градиеннта в форме
    '******************************************************************************
    Function Градиент_в_форме(ByVal f As Form, ByVal e As System.Windows.Forms.PaintEventArgs) As Integer
        ' Paints the form's client area with a horizontal gradient from Market_Green_Color on the
        ' left to Snow on the right, using the Graphics from a Paint event. It returns the client
        ' width, which is 0 when the form has no width.
        Dim m_rectangel0 As Rectangle
        Dim m_GradientBrush0 As LinearGradientBrush
        m_rectangel0 = f.ClientRectangle
        Градиент_в_форме = f.ClientRectangle.Width

        ' A zero-sized rectangle is skipped because the LinearGradientBrush constructor throws for
        ' an empty rectangle.
        If f.ClientRectangle.Width = 0 Or f.ClientRectangle.Height = 0 Then
        Else
            m_GradientBrush0 = New LinearGradientBrush(f.ClientRectangle, Market_Green_Color, Color.Snow, LinearGradientMode.Horizontal)
            e.Graphics.FillRectangle(m_GradientBrush0, m_rectangel0)
            ' The brush is created for each paint and disposed at once.
            m_GradientBrush0.Dispose()
        End If
    End Function
    '******************************************************************************
    '* конец Рисование градиеннта в форме
    '******************************************************************************

    '******************************************************************************
    '* Проверка прав доступа
    '******************************************************************************

    Public Function Права_доступа_к_справочникам( _
                                              ByVal [table] As String, _
                                              ByVal [func] As String, _
                                              ByVal [flag_msg] As Boolean) As Boolean

        '1 - если есть права
        '0 - если нет, то соответствующее сообщение

        'Наличие назначения прав

        If Запрос_Integer( _
                  "SELECT COUNT([Права доступа].[Код записи])" & _
            " FROM [Права доступа]" & _
            " JOIN Пользователи" & _
            " ON Пользователи.[Код пользователя] = [Права доступа].Код_пользователя" & _
            " JOIN [Виды прав доступа]" & _
            " ON [Права доступа].[Код вида прав доступа] = [Виды прав доступа].[Код вида прав доступа]" & _
            " JOIN [Служебные таблицы]" & _
            " ON [Права доступа].[Код права доступа] = [Служебные таблицы].[Код таблицы] " & _
            " WHERE [Пользователи].[Имя пользователя] = dbo.Пользователь()" & _
            " AND [Виды прав доступа].[Наименование вида прав доступа]='Справочники'" & _
            " AND [Служебные таблицы].[Название таблицы]='" & Replace([table], "'", "''") & "'" & _
            " AND [Права доступа].[" & Replace([func], "]", "]]") & "]=1") = 0 Then

            ' Reached when the current user, as returned by dbo.Пользователь(), has no
            ' 'Справочники' grant for this table with the [func] column equal to 1. [func] is
            ' spliced in as a column name with ] doubled, and [table] is spliced in as a literal
            ' with ' doubled. This second query reads the table's [Назначение прав доступа] value.
            ' A value of 0, or no row at all (which Запрос_Integer returns as 0), allows access.
            ' Any other value denies it.
            If Запрос_Integer( _
                      "SELECT [Назначение прав доступа]" & _
                    " FROM [Служебные таблицы] WITH (NOLOCK)" & _
                    " WHERE [Название таблицы]='" & Replace([table], "'", "''") & "'") = 0 Then

                Права_доступа_к_справочникам = True
            Else
                Права_доступа_к_справочникам = False

                ' flag_msg controls only whether the warning is shown. The result is False either
                ' way.
                If [flag_msg] = True Then
                    MsgBox("Отсутствуют права доступа. Обратитесь к администратору.", MsgBoxStyle.Exclamation, "Внимание")
                End If

            End If

        Else
            Права_доступа_к_справочникам = True
        End If

    End Function

    '******************************************************************************
    '* конец Проверка прав доступа
    '******************************************************************************

    Public Function IsConnectionFromService(cnn As SqlConnection)

        ' The parameter hides the module-level cnn. The function declares no return type, so it
        ' returns an Object holding a Boolean.
        If cnn Is Nothing Then Throw New ArgumentNullException("cnn")
        If String.IsNullOrEmpty(cnn.ConnectionString) Then Throw New ArgumentException("cnn имеет пустой ConnectionString")

        Dim builder = New SqlConnectionStringBuilder(cnn.ConnectionString)
        ' True only when the connection string has a User ID that equals "service" after trimming,
        ' ignoring case. For example, "User ID= Service " gives True. A connection string with no
        ' User ID, such as one using integrated security, gives False.
        Return Not (String.IsNullOrEmpty(builder.UserID) OrElse Not String.Compare(builder.UserID.Trim(), "service", True) = 0)
    End Function

End Module
