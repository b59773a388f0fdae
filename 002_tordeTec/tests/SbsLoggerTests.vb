''' <summary>
''' SbsLogger against the SQL Server of the connection string Norledex (the stand-in in stubs/SqlServer).
''' </summary>
Public Class SbsLoggerTests

    Private ReadOnly connStr As String = ConfigurationManager.ConnectionStrings("Norledex").ConnectionString
    ''' <summary>
    ''' Each test gets a new GUID, so filtering by origem keeps each test's rows apart from other
    ''' tests and earlier runs.
    ''' </summary>
    Private ReadOnly origem As String = Guid.NewGuid().ToString("N")
    ''' <summary>
    ''' Field initializers run in order, so connStr and origem are already set when this logger is
    ''' built.
    ''' </summary>
    Private ReadOnly logger As New SbsLogger(connStr, origem, "tester")

    ''' <summary>
    ''' Runs sql, with this test's origem as @Origem.
    ''' </summary>
    Private Function Query(sql As String) As DataTable
        Dim dt As New DataTable
        ' The same helper runs DROP TABLE statements as well as SELECTs, and always binds @Origem
        ' even when the SQL ignores it.
        Using da As New SqlDataAdapter(sql, connStr)
            da.SelectCommand.Parameters.AddWithValue("@Origem", origem)
            da.Fill(dt)
        End Using
        Return dt
    End Function

    Private Shared Function Texts(dt As DataTable) As String()
        ' Gives "Mensagem:Tipo:Identificador". Tipo is 4 for information, 2 for warning and 1 for
        ' error, so a default warning gives "c:2:1".
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) String.Format("{0}:{1}:{2}", r("Mensagem"), r("Tipo"), r("Identificador"))).ToArray()
    End Function

    Private Shared Function Ids(dt As DataTable) As Long()
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) CLng(r("Id"))).ToArray()
    End Function

    Private Function HistIds() As Long()
        ' The rows are ordered by Id, so comparisons with the written Ids depend on order.
        Return Ids(Query("SELECT Id FROM SysLogHist WHERE Origem = @Origem ORDER BY Id"))
    End Function

    <Fact>
    Public Sub NewCreatesTheMissingTables()
        ' Both tables are dropped so that the constructor below has to create them again.
        Query("DROP TABLE SysLog; DROP TABLE SysLogHist")
        Dim created As New SbsLogger(connStr, origem, "tester")
        created.WriteEntry("criado")

        Assert.Equal({"criado:4:1"}, Texts(Query("SELECT * FROM SysLog WHERE Origem = @Origem")))
        Assert.Empty(Query("SELECT * FROM SysLogHist").Rows)
    End Sub

    <Fact>
    Public Sub WriteEntryStoresEveryOverloadAndNothingWhereEscreveIsFalse()
        logger.WriteEntry("a")
        logger.WriteEntry("b", True)
        logger.WriteEntry("c", SbsLogger.LogEntryType.EntryWarning)
        logger.WriteEntry("d", SbsLogger.LogEntryType.EntryError, True)
        logger.WriteEntry("e", SbsLogger.LogEntryType.EntryError, 7)
        ' The apostrophe is removed when stored, so "f'g" comes back as "fg".
        logger.WriteEntry("f'g", SbsLogger.LogEntryType.EntryWarning, 8, True)
        ' None of the "x" calls pass True for escreve, so none of them appears in the expected
        ' rows.
        logger.WriteEntry("x", False)
        logger.WriteEntry("x", SbsLogger.LogEntryType.EntryError, False)
        logger.WriteEntry("x", SbsLogger.LogEntryType.EntryError, 9, False)

        ' Overloads without a type or Identificador store information (4) and Identificador 1.
        Assert.Equal({"a:4:1", "b:4:1", "c:2:1", "d:1:1", "e:1:7", "fg:2:8"}, Texts(logger.ReadEntrys(0, origem, -1, 0)))
        Assert.Equal("tester", logger.ReadEntryLast(origem, -1).Utilizador)
    End Sub

    <Fact>
    Public Sub WriteEntryExWritesTheMessageToTheEventLog()
        logger.WriteEntryEx("evento", SbsLogger.LogEntryType.EntryWarning, 5, True)
        logger.WriteEntryEx("nunca", SbsLogger.LogEntryType.EntryError, 6, False)

        ' Under Mono the log is read from the folder of MONO_EVENTLOG_TYPE=local:<folder>.
        Dim entry = New EventLog("Application").Entries.Cast(Of EventLogEntry).Single(Function(e) e.Source = origem)
        ' The EventLog source is the logger's origem, and the Identificador becomes the
        ' InstanceId.
        Assert.Equal(("evento", EventLogEntryType.Warning, 5L), (entry.Message, entry.EntryType, entry.InstanceId))
    End Sub

    <Fact>
    Public Sub ReadEntryByIdReadsThatEntryOrIdMinusOne()
        logger.WriteEntry("por id", SbsLogger.LogEntryType.EntryWarning, 3)
        logger.WriteEntry("depois")
        Dim id = logger.ReadEntryLast(origem, 3).Id

        Dim entry = logger.ReadEntryById(id)
        Assert.Equal(("por id", 2, 3L, origem, "tester", Today), (entry.Message, entry.Tipo, entry.Identificador, entry.Origem, entry.Utilizador, entry.DataCriacao.Date))
        ' A missing Id returns a LogEntry with Id -1, not Nothing.
        Assert.Equal(-1, logger.ReadEntryById(id + 1000).Id)
    End Sub

    <Fact>
    Public Sub ReadEntryLastFiltersByOrigemAndIdentificadorUnlessEmptyOrMinusOne()
        logger.WriteEntry("um", SbsLogger.LogEntryType.EntryInformation, 1)
        logger.WriteEntry("dois", SbsLogger.LogEntryType.EntryInformation, 2)
        Call New SbsLogger(connStr, "outra" & origem, "").WriteEntry("outra")

        ' The other logger wrote last, so with no filters its entry is the newest.
        Assert.Equal("outra", logger.ReadEntryLast("", -1).Message)
        Assert.Equal("dois", logger.ReadEntryLast(origem, -1).Message)
        Assert.Equal("um", logger.ReadEntryLast(origem, 1).Message)
        ' Nothing acts like an empty origem, and "outra" matches Identificador 1 because that is
        ' the default.
        Assert.Equal("outra", logger.ReadEntryLast(Nothing, 1).Message)
        ' No entry has Identificador 0, so the result has Id -1.
        Assert.Equal(-1, logger.ReadEntryLast(origem, 0).Id)
    End Sub

    <Fact>
    Public Sub ExistEntryErrorsCountsOnlyErrorsAfterFrom()
        logger.WriteEntry("erro", SbsLogger.LogEntryType.EntryError)
        Dim errorId = logger.ReadEntryLast(origem, -1).Id
        logger.WriteEntry("aviso", SbsLogger.LogEntryType.EntryWarning)
        logger.WriteEntry("info")

        ' From is exclusive: errorId - 1 still includes the error, but errorId leaves only the
        ' warning and the information entry.
        Assert.True(logger.ExistEntryErrors(errorId - 1, origem))
        Assert.False(logger.ExistEntryErrors(errorId, origem))
        Assert.False(logger.ExistEntryErrors(0, "outra" & origem))
    End Sub

    <Fact>
    Public Sub NumEntrysCountsTheEntries()
        Dim before = logger.NumEntrys()
        logger.WriteEntry("um")
        logger.WriteEntry("dois")

        Assert.Equal(before + 2, logger.NumEntrys())
    End Sub

    <Fact>
    Public Sub ReadEntrysReadsAfterFromWithTheFiltersAndAtMostMaxElementos()
        logger.WriteEntry("um", SbsLogger.LogEntryType.EntryError, 1)
        Dim from = logger.ReadEntryLast(origem, -1).Id
        logger.WriteEntry("dois", SbsLogger.LogEntryType.EntryInformation, 2)
        logger.WriteEntry("tres", SbsLogger.LogEntryType.EntryWarning, 2)
        logger.WriteEntry("quatro", SbsLogger.LogEntryType.EntryInformation, 1)

        Assert.Equal({"dois:4:2", "tres:2:2", "quatro:4:1"}, Texts(logger.ReadEntrys(from, origem, -1, 0)))
        ' The third argument filters by Identificador (2 here), and a negative maximum means no
        ' limit.
        Assert.Equal({"dois:4:2", "tres:2:2"}, Texts(logger.ReadEntrys(from - 1, origem, 2, -5)))
        ' A maximum of 1 keeps the lowest matching Id.
        Assert.Equal({"um:1:1"}, Texts(logger.ReadEntrys(from - 1, origem, 1, 1)))
        Assert.Equal({"Erro", "Informação", "Aviso"}, logger.ReadEntrys(from - 1, origem, -1, 3).Rows.Cast(Of DataRow).Select(Function(r) r("TipoDescr")))
    End Sub

    <Fact>
    Public Sub ReadEntrysByDateReadsTheEntriesAfterThatDay()
        logger.WriteEntry("hoje", SbsLogger.LogEntryType.EntryInformation, 1)
        logger.WriteEntry("hoje 2", SbsLogger.LogEntryType.EntryInformation, 2)

        Assert.Equal({"hoje:4:1", "hoje 2:4:2"}, Texts(logger.ReadEntrysByDate(Today.AddDays(-1), origem, -1, 0)))
        ' Today is inclusive; Identificador 2 leaves only the second entry.
        Assert.Equal({"hoje 2:4:2"}, Texts(logger.ReadEntrysByDate(Today, origem, 2, 1)))
        Assert.Empty(logger.ReadEntrysByDate(Today.AddDays(1), origem, -1, 0).Rows)
    End Sub

    <Fact>
    Public Sub MoveTopEntrysToHistMovesTheOldestKeepingTheirIds()
        ' Empties SysLog so that the three entries below are the oldest ones left.
        logger.MoveAllEntrysToHist()
        For Each message In {"um", "dois", "tres"}
            logger.WriteEntry(message)
        Next
        Dim written = Ids(logger.ReadEntrys(0, origem, -1, 0))

        Assert.True(logger.MoveTopEntrysToHist(2))
        Assert.Equal(written.Take(2), HistIds())
        Assert.Equal({"tres:4:1"}, Texts(logger.ReadEntrys(0, origem, -1, 0)))
    End Sub

    <Fact>
    Public Sub MoveAllEntrysToHistEmptiesTheLogKeepingTheIds()
        logger.WriteEntry("um")
        logger.WriteEntry("dois")
        Dim written = Ids(logger.ReadEntrys(0, origem, -1, 0))

        Assert.Equal(EnumResultType.Ok, logger.MoveAllEntrysToHist().Type)
        Assert.Equal(0, logger.NumEntrys())
        Assert.Equal(written, HistIds())
        logger.WriteEntry("tres")
        ' Ids keep rising after the log is emptied; they do not restart.
        Assert.True(logger.ReadEntryLast(origem, -1).Id > written.Last())
    End Sub

    <Fact>
    Public Sub MoveAllEntrysToHistIsErrAndKeepsTheLogWhereTheCopyFails()
        logger.WriteEntry("um")
        ' Without SysLogHist the copy fails, so the call must return Err and leave SysLog as it
        ' was.
        Query("DROP TABLE SysLogHist")
        Dim res = logger.MoveAllEntrysToHist()

        Assert.Equal((EnumResultType.Err, "Não foi possivel Copiar logs para historico."), (res.Type, res.Message))
        Assert.Equal({"um:4:1"}, Texts(logger.ReadEntrys(0, origem, -1, 0)))
    End Sub

    <Fact>
    Public Sub LogAppendsEachLineToTheFile()
        ' Naming the file after origem gives each test run its own file in the temp folder.
        Dim file = Path.Combine(Path.GetTempPath(), origem & ".log")
        logger.Log(file, "primeira")
        logger.Log(file, "segunda")

        Dim lines = IO.File.ReadAllLines(file)
        Assert.Equal(2, lines.Length)
        ' Each line is a two-two-four-digit date, the time, a space, a colon and then the message.
        Assert.Matches("^\d{2}-\d{2}-\d{4} \d{2}:\d{2}:\d{2} :primeira$", lines(0))
        Assert.EndsWith(" :segunda", lines(1))
    End Sub

End Class
