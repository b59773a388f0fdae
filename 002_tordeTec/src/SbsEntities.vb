Namespace Global.velvovoSBSEntities

    Public Enum EnumResultType
        Ok
        Err
    End Enum

    ''' <summary>
    ''' Resultado de uma operação; um novo SbsResult indica sucesso
    ''' </summary>
    Public Class SbsResult
        Public Property Type As EnumResultType = EnumResultType.Ok
        Public Property Message As String
    End Class

    ''' <summary>
    ''' Linha da tabela SysLog
    ''' </summary>
    Public Class LogEntry
        Public Property Id As Long
        Public Property DataCriacao As Date
        Public Property Tipo As Integer
        Public Property Message As String
        Public Property Identificador As Long
        Public Property Origem As String
        Public Property Utilizador As String
    End Class

    Public Class SbsHlpDb

        ''' <summary>
        ''' Retorna defaultValue quando value é Nothing ou DBNull, senão value como T
        ''' </summary>
        Public Shared Function NotNull(Of T)(value As Object, defaultValue As T) As T
            If value Is Nothing OrElse IsDBNull(value) Then Return defaultValue
            Return CType(value, T)
        End Function

    End Class

End Namespace
