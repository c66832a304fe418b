' Entry point of the stand-ins' assembly: `mono stubs.exe <command> ...`. It replaces nothing by
' itself; each command starts or installs one stand-in.
'   serve <port> <folder>   the web services stand-in (WebServices.vb), until the process is stopped
'   install-excel           the registry key of an Excel install (ExcelApplication.vb)
'   makedb <out> <file.sql>...  a database file of the Jet/ACE stand-in made from Jet SQL text
'                           (JetSqliteMakeDb.vb): the build makes the template dbldb this way
Module Program

    Function Main(ByVal args As String()) As Integer
        Select Case If(args.Length > 0, args(0), String.Empty)
            Case "serve"
                WebServicesServer.Serve(CInt(args(1)), args(2))
            Case "install-excel"
                ExcelApplication.InstallRegistry()
            Case "makedb"
                JetSqliteMakeDb.MakeDb(args(1), args.Skip(2).ToArray())
            Case Else
                Console.Error.WriteLine("usage: stubs.exe serve <port> <folder> | install-excel | makedb <out> <file.sql>...")
                Return 1
        End Select
        Return 0
    End Function

End Module
