' Backs up a file with a time stamp, loads it as XML and, given a schema and its namespace,
' validates it:  Example <file.xml> [<schema.xsd> <namespace>]
Module Program
    Function Main(args As String()) As Integer
        If args.Length <> 1 AndAlso args.Length <> 3 Then
            Console.Error.WriteLine("usage: Example <file.xml> [<schema.xsd> <namespace>]")
            Return 2
        End If
        Dim u As New Utilities(), backup = "", status As Short, message = ""
        If Not u.BackupFile2(args(0), "", "", "", args(0), "", "", "", backup, status, message) Then
            Console.Error.WriteLine(message)
            Return 1
        End If
        Console.WriteLine("Backup: " & backup)
        Dim doc As XmlDocument = Nothing
        If Not u.IsxmlDocumentLoadedSuccessfully(doc, args(0), True, message) Then
            Console.Error.WriteLine(message)
            Return 1
        End If
        If args.Length = 3 Then
            Dim result = u.ValidateAgainstSchema(doc, args(1), args(2), message)
            Console.WriteLine("Validation: " & message & " (" & result.Message & ")")
        End If
        Return 0
    End Function
End Module
