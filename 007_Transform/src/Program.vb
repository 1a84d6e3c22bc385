''' <summary>
''' Transform's start: logs on through the running client, then runs the job the command line names.
'''   tables &lt;file.xml&gt;                 import a table structure (user tables and fields)
'''   objects &lt;file.xml&gt;                import an object structure (user-defined objects)
'''   procedures &lt;file.sql&gt;             run a T-SQL file's batches (separated by GO lines)
'''   generate &lt;object code&gt; &lt;namespace&gt;  write the object's business-object code (TEMP folder)
''' Returns 0 on success.
''' </summary>
Module Program
    Function Main(ByVal args As String()) As Integer
        Dim logon As New LogonSBO.LogonSBO
        If Not logon.ConnectUseUI() Then
            Console.WriteLine("Logon failed: " & logon.Company.GetLastErrorDescription)
            Return 1
        End If
        Select Case If(args.Length > 0, args(0), "")
            Case "tables"
                Dim ts As New TableStructure.TableStructure
                ts.Load(args(1))
                Dim tableIn As New SBOTableIn
                tableIn.InSBO(logon.Company, ts)
                Console.WriteLine(tableIn.LastErrorMessage)
                Return tableIn.LastErrorCode
            Case "objects"
                Dim os As New ObjectStructure.ObjectStructure
                os.Load(args(1))
                If os.LastErrorCode <> 0 Then
                    Console.WriteLine(os.LastErrorMessage)
                    Return os.LastErrorCode
                End If
                Dim objectIn As New SBOObjectIn
                objectIn.InSBO(logon.Company, os)
                Console.WriteLine(objectIn.LastErrorMessage)
                Return objectIn.LastErrorCode
            Case "procedures"
                Dim rs As SAPbobsCOM.Recordset = logon.Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                For Each batch As String In Text.RegularExpressions.Regex.Split(IO.File.ReadAllText(args(1)), "^\s*GO\s*$", Text.RegularExpressions.RegexOptions.Multiline Or Text.RegularExpressions.RegexOptions.IgnoreCase)
                    If batch.Trim() <> "" Then rs.DoQuery(batch)
                Next
                Console.WriteLine("OK")
                Return 0
            Case "generate"
                Console.WriteLine(New BusinessObjectGenerator(args(1), logon.Company, args(2)).GO())
                Return 0
        End Select
        Console.WriteLine("Usage: Transform tables|objects <file.xml> | procedures <file.sql> | generate <object code> <namespace>")
        Return 2
    End Function
End Module
