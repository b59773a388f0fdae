''' <summary>
''' Exemplo de SbsLogger: escreve entradas de cada tipo, lê-as, conta-as e move-as para o histórico.
''' Uso: Example.exe "connection string"
''' </summary>
Module Program

    Sub Main(args As String())
        ' args(0) must hold the connection string; with no arguments this line throws
        ' IndexOutOfRangeException.
        Dim logger As New SbsLogger(args(0), "Example", Environment.UserName)
        ' An empty origem and -1 match entries from any origin and with any Identificador, so this
        ' reads the newest entry already in the log. The Id-based queries below then count only
        ' what this run writes after it.
        Dim first As Long = logger.ReadEntryLast("", -1).Id
        logger.WriteEntry("Informação de exemplo")
        logger.WriteEntry("Aviso de exemplo", SbsLogger.LogEntryType.EntryWarning)
        logger.WriteEntry("Erro de exemplo", SbsLogger.LogEntryType.EntryError, 42)
        Dim last = logger.ReadEntryLast("Example", 42)
        Console.WriteLine("ReadEntryLast(Example, 42): {0} {1} {2} {3}", last.Id, last.DataCriacao, last.Tipo, last.Message)
        Console.WriteLine("ReadEntryById({0}): {1}", last.Id - 1, logger.ReadEntryById(last.Id - 1).Message)
        ' Only errors with an Id greater than first are counted, so this is True because of the
        ' error written above.
        Console.WriteLine("ExistEntryErrors({0}, Example): {1}", first, logger.ExistEntryErrors(first, "Example"))
        Console.WriteLine("NumEntrys: {0}", logger.NumEntrys())
        ' -1 applies no Identificador filter and 0 sets no row limit, so every entry of "Example"
        ' after first is listed.
        For Each row As DataRow In logger.ReadEntrys(first, "Example", -1, 0).Rows
            Console.WriteLine("ReadEntrys: {0} {1} {2} {3}", row("Id"), row("DataCriacao"), row("TipoDescr"), row("Mensagem"))
        Next
        ' The day is an inclusive lower bound, so yesterday also takes in today's entries.
        Console.WriteLine("ReadEntrysByDate(yesterday): {0} rows", logger.ReadEntrysByDate(Today.AddDays(-1), "Example", -1, 0).Rows.Count)
        ' Moves the oldest entry to SysLogHist, keeping its Id, so NumEntrys drops by one.
        Console.WriteLine("MoveTopEntrysToHist(1): {0}", logger.MoveTopEntrysToHist(1))
        Console.WriteLine("NumEntrys: {0}", logger.NumEntrys())
        Dim res = logger.MoveAllEntrysToHist()
        Console.WriteLine("MoveAllEntrysToHist: {0} {1}", res.Type, res.Message)
        Console.WriteLine("NumEntrys: {0}", logger.NumEntrys())
        ' Appends a timestamped line to example.log in the working directory, which the next line
        ' reads back.
        logger.Log("example.log", "Exemplo concluído")
        Console.WriteLine("Log(example.log): {0}", File.ReadAllLines("example.log").Last())
    End Sub

End Module
