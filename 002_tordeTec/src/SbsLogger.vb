' Records application log entries in a SQL Server table SysLog, reads them back with optional
' filters, and moves older entries into a companion table SysLogHist. It also has a plain-text
' file appender and a Windows Event Log writer. The constructor stores the connection string,
' origem and utilizador and makes sure both tables exist, so later methods work against the schema
' that TableCreate builds. Each database operation opens its own short-lived SqlConnection from
' mConnstr, and no connection or transaction is shared between calls. All WriteEntry overloads
' funnel into the three-argument one, and the history moves rely on SysLog and SysLogHist having
' the same column order so that SELECT * copies line up.
Imports System.Data
Imports System.Data.SqlClient
Imports velvovoSBSEntities
Imports System.IO

Public Class SbsLogger

#Region " IVARS "

    'SysLog
    Private Const LogEntrysMax As Integer = 60000
    Private Const LogEntrysBlock As Integer = 5000
    ''' <summary>
    ''' Every database method opens a new SqlConnection from this string, so nothing keeps a
    ''' connection open between calls.
    ''' </summary>
    Private mConnstr As String
    ''' <summary>
    ''' Written into the Origem column of every row WriteEntry inserts, and used as the Event Log
    ''' source name in WriteEntryEx; the read filters take their own Origem argument and ignore this
    ''' value.
    ''' </summary>
    Private mOrigem As String
    Private mUtilizador As String

    ''' <summary>
    ''' TableCreate and TableClean compare their argument only with mLogName, so any other name, not
    ''' just mHisName, selects the history table.
    ''' </summary>
    Private Const mLogName As String = "SysLog"
    Private Const mHisName As String = "SysLogHist"

#End Region

#Region " ENUMS "

    ''' <summary>
    ''' The integer value is what lands in the smallint Tipo column; ExistEntryErrors counts rows
    ''' with Tipo = 1, and the ReadEntrys queries turn 1, 2 and 4 into text labels.
    ''' </summary>
    Public Enum LogEntryType As Integer
        EntryError = 1
        EntryInformation = 4
        EntryWarning = 2
    End Enum

#End Region

#Region " CONSTRUCTOR "

    ''' <summary>
    ''' Instancia de logger que escreve na tabela SysLog
    ''' </summary>
    ''' <param name="connectionstring"></param>
    ''' <param name="origem">Identification of LogEntry origem</param>
    ''' <remarks></remarks>
    Sub New(ByVal connectionstring As String, ByVal origem As String, ByVal utilizador As String)
        'Armazena
        mConnstr = connectionstring
        ' TableExists and TableCreate both catch their own exceptions, so building an instance
        ' with a bad connection string does not throw here; the failure only shows later as lost
        ' writes or empty reads.
        mOrigem = origem
        mUtilizador = utilizador
        'Verifica existencia de tabela Log
        If Not TableExists(mLogName) Then TableCreate(mLogName)
        'Verifica existencia de tabela Log Hist
        If Not TableExists(mHisName) Then TableCreate(mHisName)
    End Sub

#End Region

#Region " WriteEntry "

    ''' <summary>
    ''' Escreve mesagem em SysLog
    ''' </summary>
    ''' <param name="message"></param>
    ''' <remarks></remarks>
    Public Sub WriteEntry(message As String)
        ' Overloads without an identificador store 1 in Identificador, and those without a type
        ' store EntryInformation.
        Call WriteEntry(message, LogEntryType.EntryInformation, 1)
    End Sub

    ''' <summary>
    ''' Escreve mesagem em SysLog
    ''' </summary>
    ''' <param name="message"></param>
    ''' <remarks></remarks>
    Public Sub WriteEntry(message As String, escreve As Boolean)
        ' When escreve is False the call returns without opening a connection.
        If escreve Then Call WriteEntry(message, LogEntryType.EntryInformation, 1)
    End Sub

    ''' <summary>
    ''' Escreve mesagem em SysLog
    ''' </summary>
    ''' <param name="message"></param>
    ''' <param name="tipo"></param>
    ''' <remarks></remarks>
    Public Sub WriteEntry(message As String, tipo As LogEntryType)
        Call WriteEntry(message, tipo, 1)
    End Sub

    ''' <summary>
    ''' Escreve mesagem em SysLog
    ''' </summary>
    ''' <param name="message"></param>
    ''' <param name="tipo"></param>
    ''' <remarks></remarks>
    Public Sub WriteEntry(message As String, tipo As LogEntryType, escreve As Boolean)
        If escreve Then Call WriteEntry(message, tipo, 1)
    End Sub

    ''' <summary>
    ''' Escreve mesagem em SysLog
    ''' </summary>
    ''' <param name="message"></param>
    ''' <param name="tipo"></param>
    ''' <param name="identificador"></param>
    ''' <remarks></remarks>
    Public Sub WriteEntry(message As String, tipo As LogEntryType, identificador As Long)
        ' Builds one INSERT in which the timestamp, type and identificador are written into the
        ' SQL text, while message, origem and utilizador are sent as parameters.
        Dim sql As String = String.Empty
        sql &= ""
        sql &= "INSERT INTO [SysLog] " & vbCrLf
        sql &= "     ( " & vbCrLf
        sql &= "          [DataCriacao] " & vbCrLf
        sql &= "         ,[Tipo] " & vbCrLf
        sql &= "         ,[Mensagem] " & vbCrLf
        sql &= "         ,[Identificador] " & vbCrLf
        sql &= "         ,[Origem] " & vbCrLf
        sql &= "         ,[Utilizador] " & vbCrLf
        sql &= "     ) " & vbCrLf
        sql &= "VALUES " & vbCrLf
        sql &= "     ( " & vbCrLf
        ' DataCriacao comes from the client's local clock as text with a literal T between date
        ' and time and no fractional seconds, so entries written in the same second share a
        ' timestamp and only Id orders them.
        sql &= "          '" & Format(System.DateTime.Now, "yyyy-MM-ddTHH:mm:ss") & "' " & vbCrLf
        sql &= "         ," & CInt(tipo) & "  " & vbCrLf                   'Tipo
        sql &= "         ,@Mensagem  " & vbCrLf                            'Mensagem
        ' identificador is a Long but the column is int; a value outside the int range makes SQL
        ' Server reject the insert, and the Catch below swallows that, so the entry is not stored.
        sql &= "         ," & identificador & "  " & vbCrLf              'Identificador
        sql &= "         ,@Origem  " & vbCrLf                              'Origem
        sql &= "         ,@Utilizador  " & vbCrLf                          'Utilizador
        sql &= "     )  " & vbCrLf
        Try
            Using cnn As New SqlConnection(mConnstr)
                Using cmd As New SqlCommand(sql)
                    cmd.Connection = cnn
                    ' Apostrophes are removed before storing, so "can't" is saved as "cant"; If
                    ' turns a Nothing result into an empty string, which keeps the insert within
                    ' the NOT NULL Mensagem column, and the same fallback covers Origem.
                    cmd.Parameters.AddWithValue("@Mensagem", If(Replace(message, "'", ""), ""))
                    cmd.Parameters.AddWithValue("@Origem", If(mOrigem, ""))
                    cmd.Parameters.AddWithValue("@Utilizador", If(mUtilizador, ""))
                    cnn.Open()
                    cmd.ExecuteNonQuery()
                    cnn.Close()
                End Using
            End Using
        Catch ex As Exception
            ' Problem writing to log, don't care!
        End Try
    End Sub

    ''' <summary>
    ''' Escreve em Windows Log mesagem 
    ''' </summary>
    ''' <param name="message"></param>
    ''' <param name="tipo"></param>
    ''' <param name="identificador"></param>
    ''' <remarks></remarks>
    Public Sub WriteEntryEx(message As String, tipo As LogEntryType, identificador As Long, escreve As Boolean)
        ' There is no Try here, unlike WriteEntry, so failures reach the caller: CreateEventSource
        ' can fail without the rights to register a source, CInt throws OverflowException for an
        ' identificador outside the Integer range, and EventLog.WriteEntry rejects event IDs
        ' outside 0 to 65535.
        If Not escreve Then Exit Sub
        ' The origem is the source; LogEntryType's values are EventLogEntryType's.
        If Not EventLog.SourceExists(mOrigem) Then EventLog.CreateEventSource(mOrigem, "Application")
        EventLog.WriteEntry(mOrigem, message, CType(tipo, EventLogEntryType), CInt(identificador))
    End Sub

    ''' <summary>
    ''' Gated by escreve like the other flag overloads, but it passes a caller-chosen identificador
    ''' to the database writer, not to the Event Log.
    ''' </summary>
    Public Sub WriteEntry(message As String, tipo As LogEntryType, identificador As Long, escreve As Boolean)
        If Not escreve Then Exit Sub
        WriteEntry(message, tipo, identificador)
    End Sub

#End Region

#Region " ReadEntrys "

    ''' <summary>
    ''' Retorna evento do log (error) por Id
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReadEntryById(Id As Long) As LogEntry
        Dim res As New LogEntry
        Dim dt As New DataTable
        ' Id is the primary key of SysLog, so the query returns at most one row; @Id travels as a
        ' Long parameter.
        Dim sql As String = "SELECT [Id], [DataCriacao], [Tipo], [Mensagem], [Identificador], [Origem], [Utilizador] FROM SysLog WHERE [Id]=@Id"
        Try
            Using con As New SqlConnection(mConnstr)
                Using da As New SqlDataAdapter(sql, con)
                    da.SelectCommand.Parameters.AddWithValue("@Id", Id)
                    da.Fill(dt)
                End Using
            End Using
            ' Id = -1 tells the caller that no row has that Id.
            If dt.Rows.Count = 0 Then res.Id = -1 Else FillEntry(res, dt.Rows(0))
        Catch ex As Exception
        End Try
        ' An exception is swallowed and res is returned as far as it had been filled, so in that
        ' case Id is not set to -1.
        Return res
    End Function

    ''' <summary>
    ''' Shared by ReadEntryById and ReadEntryLast; the columns read here must stay in both of their
    ''' SELECT lists.
    ''' </summary>
    Private Sub FillEntry(res As LogEntry, dr As DataRow)
        res.Id = CLng(dr("Id"))
        res.DataCriacao = CDate(dr("DataCriacao"))
        res.Tipo = CInt(dr("Tipo"))
        res.Message = CStr(dr("Mensagem"))
        ' Identificador is int in the table, so CLng always fits.
        res.Identificador = CLng(dr("Identificador"))
        res.Origem = CStr(dr("Origem"))
        ' WriteEntry never writes NULL to Utilizador, so CStr holds for rows written
        ' by this class. A NULL written elsewhere throws here and is caught by the caller.
        res.Utilizador = CStr(dr("Utilizador"))
    End Sub

    ''' <summary>
    ''' Retorna ultimo evento do log -1 se origem ou identificador não estiverem carregados, identificador = -1 para excluir
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReadEntryLast(Origem As String, identificador As Long) As LogEntry
        ' Builds an optional WHERE from the two filters and takes the single row with the highest
        ' Id that matches, returning Id = -1 when nothing matches.
        Dim res As New LogEntry
        Dim sql As String = String.Empty

        Dim Where As String = String.Empty  'Clausula WHERE
        Dim CondOrigem As String = String.Empty  'Clausula WHERE Origem
        Dim CondIdent As String = String.Empty  'Clausula WHERE Identificador

        Dim dt As DataTable = Nothing

        ' In VB a Nothing string compares equal to "", so passing Nothing for Origem drops the
        ' Origem filter just as an empty string does.
        If Origem <> "" Then CondOrigem = "[Origem]=@Origem "
        ' -1 is the value that drops the identificador filter; any other value, including 0, is
        ' matched exactly and written straight into the SQL text.
        If Not identificador = -1 Then CondIdent = "[Identificador]=" & identificador & " "
        ' Example: Origem "A" and identificador 7 give WHERE [Origem]=@Origem AND
        ' [Identificador]=7; with both filters off there is no WHERE, and the newest row of the
        ' whole table is returned.
        If (CondOrigem = "" And CondIdent = "") Then
            Where = String.Empty
        ElseIf (CondOrigem <> "" And CondIdent <> "") Then
            Where = "WHERE   " & CondOrigem & " AND " & CondIdent
        ElseIf (CondOrigem <> "" And CondIdent = "") Then
            Where = "WHERE   " & CondOrigem
        ElseIf (CondOrigem = "" And CondIdent <> "") Then
            Where = "WHERE   " & CondIdent
        End If

        sql &= ""
        sql &= "SELECT TOP 1  [Id], [DataCriacao], [Tipo], [Mensagem], [Identificador], [Origem], [Utilizador]  " & vbCrLf
        sql &= "FROM     SysLog  " & vbCrLf
        sql &= Where & vbCrLf
        ' TOP 1 with descending Id picks the highest Id, which under IDENTITY(1,1) is the last
        ' inserted row and not necessarily the latest DataCriacao.
        sql &= "ORDER BY [Id] DESC  " & vbCrLf

        Try
            dt = New DataTable
            Using con As New SqlConnection(mConnstr)
                ' The connection is opened first, so Fill uses it as it is and leaves it open for
                ' the explicit Close below.
                con.Open()
                Using da As New SqlDataAdapter(sql, con)
                    ' The parameter is added only when CondOrigem has put @Origem into the text.
                    If CondOrigem <> "" Then da.SelectCommand.Parameters.AddWithValue("@Origem", Origem)
                    da.Fill(dt)
                End Using
                con.Close()
                If dt.Rows.Count = 0 Then
                    res.Id = -1
                    ' Exit Try still leaves through End Using, so the connection is disposed.
                    Exit Try
                Else
                    FillEntry(res, dt.Rows(0))
                End If
            End Using
        Catch ex As Exception

        End Try
        Return res
    End Function

    ''' <summary>
    ''' Indica se existem Erros no Log a partir de determinado Id
    ''' </summary>
    ''' <param name="from"></param>
    ''' <param name="Origem"></param>
    ''' <returns>Retorna true caso existam erros e false se não existir erros</returns>
    ''' <remarks></remarks>
    Public Function ExistEntryErrors(from As Long, Origem As String) As Boolean
        Dim res As Boolean = False
        Dim sql As String = String.Empty

        Dim Where As String = String.Empty  'Clausula WHERE
        Dim CondOrigem As String = String.Empty  'Clausula WHERE Origem
        Dim CondFrom As String = String.Empty  'Clausula WHERE From

        Dim dt As DataTable = Nothing

        If Origem <> "" Then CondOrigem = "[Origem]=@Origem "
        ' CondFrom is always set, so every query filters on [Id] > from and Tipo = 1, and only the
        ' Origem part is optional. Example: from 100 and Origem "A" give WHERE [Origem]=@Origem
        ' AND [Id] >100 AND Tipo = 1.
        CondFrom = "[Id] >" & from & " "
        If (CondOrigem = "" And CondFrom = "") Then
            Where = "WHERE Tipo = 1 " 'Erros
        ElseIf (CondOrigem <> "" And CondFrom <> "") Then
            Where = "WHERE   " & CondOrigem & " AND " & CondFrom & " AND Tipo = 1 "
        ElseIf (CondOrigem <> "" And CondFrom = "") Then
            Where = "WHERE   " & CondOrigem & " AND Tipo = 1 "
        ElseIf (CondOrigem = "" And CondFrom <> "") Then
            Where = "WHERE   " & CondFrom & " AND Tipo = 1 "
        End If

        sql &= ""
        ' COUNT returns a single row holding 0 when nothing matches, so the result is that count
        ' compared with zero.
        sql &= "SELECT	COUNT([Id])  " & vbCrLf
        sql &= "FROM     SysLog  " & vbCrLf
        sql &= Where & vbCrLf

        Try
            dt = New DataTable
            Using con As New SqlConnection(mConnstr)
                con.Open()
                Using da As New SqlDataAdapter(sql, con)
                    If CondOrigem <> "" Then da.SelectCommand.Parameters.AddWithValue("@Origem", Origem)
                    da.Fill(dt)
                End Using
                con.Close()
            End Using
            If dt.Rows.Count = 0 Then
                res = False
            Else
                res = CInt(dt.Rows(0)(0)) > 0
            End If
        Catch ex As Exception
            ' Unlike the row readers, failures here are passed on to the caller.
            Throw ex
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Retorna numero de entradas no log ou -1 caso a tabela não exista
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function NumEntrys() As Integer
        ' Counts every row in SysLog with no filter; errors reach the caller through the rethrow
        ' below.
        Dim res As Integer = -1
        Dim sql As String = String.Empty
        Dim dt As DataTable = Nothing
        Dim dr As DataRow
        sql &= ""
        sql &= "SELECT	COUNT(0) AS NUM " & vbCrLf
        sql &= "FROM     SysLog  " & vbCrLf

        Try
            dt = New DataTable
            Using con As New SqlConnection(mConnstr)
                con.Open()
                Using da As New SqlDataAdapter(sql, con)
                    da.Fill(dt)
                End Using
                con.Close()
                If dt.Rows.Count > 0 Then
                    dr = dt.Rows(0)
                    res = CInt(SbsHlpDb.NotNull(Of Object)(dr("NUM"), 0))
                Else
                    res = 0
                End If
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Lê linhas existentes na tabela de O Log
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReadEntrys(from As Long, Origem As String, identificador As Long, MaxElementos As Integer) As DataTable
        'Se entrar aqui é para ficar com os dados filtrados e com um custo de registo levado a 5000
        'Fica com os ultimos 5000 aprox, apartir do painel o log é limpo e fica com registos duplicados nos históricos podendo utilizar-se o Id unico para descarta-los.
        Dim res As DataTable = Nothing
        Dim sql As String = String.Empty
        Dim Where As String = String.Empty  'Clausula WHERE
        Dim CondOrigem As String = String.Empty  'Clausula WHERE Origem
        Dim CondIdnt As String = String.Empty  'Clausula WHERE identificador
        Dim CondFrom As String = String.Empty  'Clausula WHERE From

        ' Rows are always limited to Id greater than from, so a caller can page by passing the
        ' last Id already read; from 0 starts at the beginning because identity Ids start at 1.
        CondFrom = "[Id] >" & from & " "                  'Sempre utiliza o from
        If Origem <> "" Then CondOrigem = "[Origem]=@Origem "
        If Not identificador = -1 Then CondIdnt = "[Identificador]=" & identificador & " "

        If (CondOrigem = "" And CondIdnt = "") Then
            Where = "WHERE   " & CondFrom
        ElseIf (CondOrigem <> "" And CondIdnt <> "") Then
            Where = "WHERE   " & CondOrigem & " AND " & CondIdnt & " AND " & CondFrom
        ElseIf (CondOrigem <> "" And CondIdnt = "") Then
            Where = "WHERE   " & CondOrigem & " AND " & CondFrom
        ElseIf (CondOrigem = "" And CondIdnt <> "") Then
            Where = "WHERE   " & CondIdnt & " AND " & CondFrom
        End If

        sql &= ""
        ' A MaxElementos of 0 or less drops TOP and returns every matching row; otherwise TOP(n)
        ' with the ascending ORDER BY gives the n lowest Ids after from. Example: from 500 and
        ' MaxElementos 100 return up to 100 rows with the smallest Ids above 500.
        If MaxElementos <= 0 Then
            sql &= "SELECT	  " & vbCrLf
        Else
            sql &= "SELECT	TOP(" & MaxElementos & ") " & vbCrLf
        End If
        ' TipoDescr gives a text label for each of the three enum values; any other Tipo yields
        ' NULL in that column.
        sql &= "         [Id], [DataCriacao], [Tipo], CASE WHEN Tipo=1 THEN 'Erro' WHEN Tipo=4 THEN 'Informação' WHEN Tipo=2 THEN 'Aviso' END TipoDescr, [Mensagem], [identificador], [Origem], [Utilizador]  " & vbCrLf
        sql &= "FROM     SysLog  " & vbCrLf
        sql &= Where & vbCrLf
        sql &= "ORDER BY Id   " & vbCrLf

        Try
            ' res is created before the query runs, so the caller gets a DataTable rather than
            ' Nothing even when the query fails.
            res = New DataTable
            Using con As New SqlConnection(mConnstr)
                con.Open()
                Using da As New SqlDataAdapter(sql, con)
                    If CondOrigem <> "" Then da.SelectCommand.Parameters.AddWithValue("@Origem", Origem)
                    da.Fill(res)
                End Using
                con.Close()
            End Using
        Catch ex As Exception
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Lê linhas existentes na tabela de O Log
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReadEntrysByDate(from As Date, Origem As String, identificador As Long, MaxElementos As Integer) As DataTable
        'Se entrar aqui é para ficar com os dados filtrados e com um custo de registo levado a 5000
        'Fica com os ultimos 5000 aprox, apartir do painel o log é limpo e fica com registos duplicados nos históricos podendo utilizar-se o Id unico para descarta-los.
        Dim res As DataTable = Nothing
        Dim sql As String = String.Empty
        Dim Where As String = String.Empty  'Clausula WHERE
        Dim CondOrigem As String = String.Empty  'Clausula WHERE Origem
        Dim CondIdnt As String = String.Empty  'Clausula WHERE identificador
        Dim CondFrom As String = String.Empty  'Clausula WHERE From

        ' Only the date part of from is used, set to midnight, and the comparison is strict: a row
        ' stamped exactly at midnight of that day is left out, while the rest of that day is
        ' included.
        CondFrom = "[DataCriacao] >  CONVERT(DATETIME, '" & (from.ToString("yyyy-MM-dd") & " 00:00:00") & "', 102) " 'Sempre utiliza o from
        If Origem <> "" Then CondOrigem = "[Origem]=@Origem "
        If Not identificador = -1 Then CondIdnt = "[Identificador]=" & identificador & " "

        If (CondOrigem = "" And CondIdnt = "") Then
            Where = "WHERE   " & CondFrom
        ElseIf (CondOrigem <> "" And CondIdnt <> "") Then
            Where = "WHERE   " & CondOrigem & " AND " & CondIdnt & " AND " & CondFrom
        ElseIf (CondOrigem <> "" And CondIdnt = "") Then
            Where = "WHERE   " & CondOrigem & " AND " & CondFrom
        ElseIf (CondOrigem = "" And CondIdnt <> "") Then
            Where = "WHERE   " & CondIdnt & " AND " & CondFrom
        End If

        sql &= ""
        If MaxElementos <= 0 Then
            sql &= "SELECT	  " & vbCrLf
        Else
            sql &= "SELECT	TOP(" & MaxElementos & ") " & vbCrLf
        End If
        sql &= "      	[Id], [DataCriacao], [Tipo], CASE WHEN Tipo=1 THEN 'Erro' WHEN Tipo=4 THEN 'Informação' WHEN Tipo=2 THEN 'Aviso' END TipoDescr, [Mensagem], [identificador], [Origem], [Utilizador]  " & vbCrLf
        sql &= "FROM     SysLog  " & vbCrLf
        sql &= Where & vbCrLf
        ' Ordered by DataCriacao, so TOP(n) yields the n earliest entries after the cutoff; rows
        ' sharing the same second have no defined order among themselves.
        sql &= "ORDER BY [DataCriacao] " & vbCrLf

        Try
            res = New DataTable
            Using con As New SqlConnection(mConnstr)
                con.Open()
                Using da As New SqlDataAdapter(sql, con)
                    If CondOrigem <> "" Then da.SelectCommand.Parameters.AddWithValue("@Origem", Origem)
                    da.Fill(res)
                End Using
                con.Close()
            End Using
        Catch ex As Exception

        End Try

        Return res
    End Function

#End Region

#Region " Maintenance Log "

    ''' <summary>
    ''' Copies rows older than Numdias days into SysLogHist and then deletes them from SysLog in one
    ''' batch. The cutoff comes from the server's SYSDATETIME, while DataCriacao was written from
    ''' the client's clock. Example: Numdias 30 moves entries created before the server's current
    ''' time minus 30 days.
    ''' </summary>
    Private Function CleanEntrysOlderThan(Numdias As Integer) As Boolean
        Dim res As Boolean = True
        Dim sql As String = String.Empty
        Try
            sql &= "INSERT INTO	[SysLogHist] " & vbCrLf
            ' SELECT * relies on SysLogHist having the same columns in the same order as SysLog,
            ' as TableCreate builds them; Id is copied as it is because SysLogHist.Id is not an
            ' identity column.
            sql &= "     SELECT      *  " & vbCrLf
            sql &= "     FROM        [SysLog]  " & vbCrLf
            sql &= "     WHERE       (datacriacao < DATEADD(day, -" & Numdias & ", SYSDATETIME())) " & vbCrLf
            sql &= "     ORDER BY    SysLog.Id  " & vbCrLf
            sql &= ";" & vbCrLf
            sql &= "DELETE FROM [SysLog] WHERE (datacriacao < DATEADD(day, -" & Numdias & ", SYSDATETIME())) " & vbCrLf
            Using cnn As New SqlConnection(mConnstr)
                Using cmd As New SqlCommand(sql)
                    cmd.Connection = cnn
                    cnn.Open()
                    cmd.ExecuteNonQuery()
                    cnn.Close()
                End Using
            End Using
        Catch ex As Exception
            ' Any SQL error, including a primary key clash on an Id already in SysLogHist, ends up
            ' as False.
            res = False
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Deletes from SysLogHist only, using the same server-side cutoff expression as
    ''' CleanEntrysOlderThan, so these rows are not kept anywhere else.
    ''' </summary>
    Private Function CleanEntrysHistOlderThan(Numdias As Integer) As Boolean
        Dim res As Boolean = True
        Dim sql As String = String.Empty
        Try
            sql &= "DELETE FROM [SysLogHist] WHERE (datacriacao < DATEADD(day, -" & Numdias & ", SYSDATETIME())) " & vbCrLf
            Using cnn As New SqlConnection(mConnstr)
                Using cmd As New SqlCommand(sql)
                    cmd.Connection = cnn
                    cnn.Open()
                    cmd.ExecuteNonQuery()
                    cnn.Close()
                End Using
            End Using
        Catch ex As Exception
            res = False
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Copia os Primeiros NumElements para o historico de SysLog 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function MoveTopEntrysToHist(NumElements As Integer) As Boolean
        ' Example: NumElements 5000 moves the 5000 lowest Ids; 0 gives TOP (0), which copies and
        ' deletes nothing; a negative value makes the SQL fail, and the method returns False.
        Dim res As Boolean = True
        Dim sql As String = String.Empty
        Try
            sql &= "INSERT INTO	[SysLogHist] " & vbCrLf
            ' Both statements order by Id, so the NumElements oldest entries are copied and then deleted.
            sql &= "     SELECT      TOP ( " & NumElements & ") *  " & vbCrLf
            sql &= "     FROM        [SysLog]  " & vbCrLf
            sql &= "     ORDER BY    SysLog.Id  " & vbCrLf
            sql &= ";" & vbCrLf
            sql &= " DELETE  FROM [SysLog] WHERE Id IN (SELECT TOP ( " & NumElements & ") Id  " & vbCrLf
            sql &= "     FROM        [SysLog]  ORDER BY Id)  " & vbCrLf
            Using cnn As New SqlConnection(mConnstr)
                Using cmd As New SqlCommand(sql)
                    cmd.Connection = cnn
                    cnn.Open()
                    cmd.ExecuteNonQuery()
                    cnn.Close()
                End Using
            End Using
        Catch ex As Exception
            res = False
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Copia todos os elementos do log para o historico e limpa o Log
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function MoveAllEntrysToHist() As SbsResult
        ' When both steps succeed, res is returned as constructed; only a failure sets Type to Err
        ' with a message. If the copy fails, SysLog is not cleared, so a failed copy removes
        ' nothing.
        Dim res As New SbsResult
        'Copia para historico
        If CopyAllToHist() Then
            'Limpa Tabela de Log
            If Not TableClean(mLogName) Then
                res.Type = EnumResultType.Err
                res.Message = "Não foi possivel limpar histórico de Logs."
            End If
        Else
            res.Type = EnumResultType.Err
            res.Message = "Não foi possivel Copiar logs para historico."
        End If
        Return res
    End Function

#End Region

#Region " Table Management "

    ''' <summary>
    ''' GetSchema("Tables") takes four restrictions: catalog, schema, table name and table type.
    ''' Only index 2 is set, so a table with this name in any schema of the connection's database
    ''' counts as existing.
    ''' </summary>
    Private Function TableExists(tablename As String) As Boolean
        Dim res As Boolean = False
        Dim dTable As DataTable = Nothing
        Dim columnRestrictions(3) As String
        Try
            Using cnn As New SqlClient.SqlConnection(mConnstr)
                cnn.Open()
                columnRestrictions(2) = tablename
                dTable = cnn.GetSchema("Tables", columnRestrictions)
                If dTable.Rows.Count = 0 Then
                    'Tabela não existe
                    res = False
                Else
                    res = True
                End If
                cnn.Close()
                dTable.Dispose()
            End Using
        Catch ex As Exception
        End Try

        ' A failed connection or query returns False, which makes the constructor attempt
        ' TableCreate, and that method also swallows its own errors.
        Return res
    End Function

    ''' <summary>
    ''' Emits CREATE TABLE for SysLog when the name equals mLogName and for SysLogHist otherwise;
    ''' the two differ in the Id column, an identity in SysLog and a plain int in SysLogHist, so
    ''' copied rows keep their original Id.
    ''' </summary>
    Private Function TableCreate(tablename As String) As Boolean
        Dim res As Boolean
        Dim sql As String = String.Empty
        Try
            'Cria estrutura sql de base de dados para a tabela
            If tablename = mLogName Then
                sql &= "CREATE TABLE [dbo].[SysLog] " & vbCrLf
                sql &= "    ( " & vbCrLf
                sql &= "       [Id] [int] IDENTITY(1,1), " & vbCrLf
                sql &= "       [DataCriacao] [datetime] NOT NULL, " & vbCrLf
                sql &= "       [Tipo] [smallint] NOT NULL, " & vbCrLf
                sql &= "       [Mensagem] [nvarchar](MAX) NOT NULL, " & vbCrLf
                sql &= "       [Identificador] [int] NOT NULL, " & vbCrLf
                ' Origem holds at most 250 characters; with a longer origem passed to the
                ' constructor, every insert is rejected by SQL Server and swallowed by WriteEntry.
                sql &= "       [Origem] [nvarchar](250) NOT NULL, " & vbCrLf
                ' Utilizador is the only nullable column, and WriteEntry's empty-string fallbacks
                ' keep its inserts within the NOT NULL rules of the other columns.
                sql &= "       [Utilizador] [nvarchar](250) NULL, " & vbCrLf
                sql &= "       CONSTRAINT [PK_SysLog] PRIMARY KEY CLUSTERED  " & vbCrLf
                sql &= "           ( " & vbCrLf
                sql &= "               [Id] Asc " & vbCrLf
                sql &= "           ) " & vbCrLf
                sql &= "       WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY] " & vbCrLf
                sql &= "    ) " & vbCrLf
                sql &= "    ON [PRIMARY] " & vbCrLf
            Else
                sql &= "CREATE TABLE [dbo].[SysLogHist] " & vbCrLf
                sql &= "    ( " & vbCrLf
                ' There is no IDENTITY here: Ids arrive from SysLog, and the primary key rejects a
                ' second copy of the same Id.
                sql &= "       [Id] [int] NOT NULL, " & vbCrLf
                sql &= "       [DataCriacao] [datetime] NOT NULL, " & vbCrLf
                sql &= "       [Tipo] [smallint] NOT NULL, " & vbCrLf
                sql &= "       [Mensagem] [nvarchar](MAX) NOT NULL, " & vbCrLf
                sql &= "       [Identificador] [int] NOT NULL, " & vbCrLf
                sql &= "       [Origem] [nvarchar](250) NOT NULL, " & vbCrLf
                sql &= "       [Utilizador] [nvarchar](250) NULL, " & vbCrLf
                sql &= "       CONSTRAINT [PK_SysLogHist] PRIMARY KEY CLUSTERED  " & vbCrLf
                sql &= "           ( " & vbCrLf
                sql &= "               [Id] Asc " & vbCrLf
                sql &= "           ) " & vbCrLf
                sql &= "       WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY] " & vbCrLf
                sql &= "    ) " & vbCrLf
                sql &= "    ON [PRIMARY] " & vbCrLf
            End If
            'Cria tabela
            Using cnn As New SqlConnection(mConnstr)
                Using cmd As New SqlCommand(sql)
                    cmd.Connection = cnn
                    cnn.Open()
                    cmd.ExecuteNonQuery()
                    cnn.Close()
                End Using
            End Using
        Catch ex As Exception
        End Try
        Return res
    End Function

    ''' <summary>
    ''' OBJECT_ID with type 'U' makes the drop a no-op when no user table of that name exists. res
    ''' becomes True when the command runs without an exception, whether or not a table was dropped.
    ''' </summary>
    Private Function TableDelete(tablename As String) As Boolean
        Dim res As Boolean = False
        Dim sql As String = String.Empty
        Try
            sql = "IF OBJECT_ID('dbo." & tablename & "', 'U') IS NOT NULL "
            sql &= "BEGIN "
            sql &= "DROP TABLE dbo." & tablename & " "
            sql &= "END"
            Using cnn As New SqlConnection(mConnstr)
                Using cmd As New SqlCommand(sql)
                    cmd.Connection = cnn
                    cnn.Open()
                    cmd.ExecuteNonQuery()
                    cnn.Close()
                End Using
            End Using
            res = True
        Catch ex As Exception
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Copies every SysLog row into SysLogHist and leaves SysLog untouched; MoveAllEntrysToHist
    ''' clears SysLog afterwards only when this returns True.
    ''' </summary>
    Private Function CopyAllToHist() As Boolean
        Dim res As Boolean = True
        Dim sql As String = String.Empty
        'Copia registos para historico
        Try
            sql &= "INSERT INTO	[SysLogHist] " & vbCrLf
            sql &= "     SELECT      *  " & vbCrLf
            sql &= "     FROM        [SysLog]  " & vbCrLf
            sql &= "     ORDER BY    SysLog.Id  " & vbCrLf
            Using cnn As New SqlConnection(mConnstr)
                Using cmd As New SqlCommand(sql)
                    cmd.Connection = cnn
                    cnn.Open()
                    cmd.ExecuteNonQuery()
                    cnn.Close()
                End Using
            End Using
        Catch ex As Exception
            res = False
        End Try
        Return res
    End Function

    ''' <summary>
    ''' DELETE without WHERE removes every row but keeps the table. Unlike TRUNCATE, it does not
    ''' reset the identity, so new SysLog Ids keep rising above the old ones and do not collide with
    ''' Ids already in SysLogHist.
    ''' </summary>
    Private Function TableClean(tablename As String) As Boolean
        Dim res As Boolean = True
        Dim sql As String = String.Empty
        'Limpa Tabela
        Try
            If tablename = mLogName Then
                sql = "DELETE FROM [SysLog] " & vbCrLf
            Else
                sql = "DELETE FROM [SysLogHist] " & vbCrLf
            End If
            Using cnn As New SqlConnection(mConnstr)
                Using cmd As New SqlCommand(sql)
                    cmd.Connection = cnn
                    cnn.Open()
                    cmd.ExecuteNonQuery()
                    cnn.Close()
                End Using
            End Using
        Catch ex As Exception
            res = False
        End Try
        Return res
    End Function

#End Region

#Region " FileLogRegister "

    ''' <summary>
    ''' Acrescenta uma linha a um ficheiro Log
    ''' </summary>
    ''' <param name="sFile">String com o Path para o ficheiro de Log</param>
    ''' <param name="sTxt">String com o conteudo para escrever</param>
    ''' <remarks></remarks>
    Public Sub Log(sFile As String, sTxt As String)
        ' File.AppendText creates the file when it is missing and appends otherwise, and there is
        ' no Try, so a bad path or locked file throws to the caller. Each line holds the date as
        ' dd-MM-yyyy, a space, the time as HH:mm:ss, then a space, a colon and the text.
        Using w As StreamWriter = File.AppendText(sFile)
            ' Write to the file:    
            w.WriteLine("{0} {1} :{2}", DateTime.Now.ToString("dd-MM-yyyy"), DateTime.Now.ToString("HH:mm:ss"), sTxt)
        End Using
    End Sub

#End Region

End Class
