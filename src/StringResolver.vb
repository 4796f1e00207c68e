''' <summary>
''' Stand-in: the program keeps its own strings hidden behind kz(number). None is decoded here, so
''' every one reads as empty, and what rests on them (MailMerge's SQL, INI keys and patterns) does
''' not run.
''' </summary>
Friend NotInheritable Class StringResolver

    Public Shared Function kz(ByVal iKey As Integer) As String
        Return String.Empty
    End Function

End Class
