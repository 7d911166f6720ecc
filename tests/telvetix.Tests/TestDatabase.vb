<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A database of its own on the MariaDB of db/mariadb.sh (127.0.0.1:3344, user iaccess), made as an
''' installation makes it: db/schema.sql, then the application's schema upgrade (TS_Database.dbUpdate).
''' ToolKit.mysql and APP.Database point at it while the test runs.
''' </summary>
Public NotInheritable Class TestDatabase
    Implements IDisposable

    Public Const Server As String = "host=127.0.0.1;port=3344;user id=iaccess;password=<db-password>;"
    Public ReadOnly Name As String = "test_" & Guid.NewGuid().ToString("N").Substring(0, 12)

    ''' <summary>
    ''' The main program's application object, as its start makes it.
    ''' </summary>
    Public Shared ReadOnly Property App As TS_Application
        Get
            If mdlComune.APP Is Nothing Then
                mdlComune.APP = New TS_Application("001")
                tsglobal.Iapp = mdlComune.APP
                Classes.Moduli.Comune.APP = mdlComune.APP
                AppMultilanguage.init("en-US")
            End If
            Return mdlComune.APP
        End Get
    End Property

    ''' <param name="schema">Nothing: an empty database; "base": db/schema.sql only; otherwise upgraded.</param>
    Public Sub New(Optional schema As String = "upgraded")
        ToolKit.mysql.ConnectionString = Server
        ToolKit.mysql.Execute("CREATE DATABASE " & Name & " CHARACTER SET utf8")
        App.Database.Addr = "127.0.0.1"
        App.Database.Name = Name
        App.Database.GetConnectionString()
        If schema Is Nothing Then Return
        If Not ToolKit.mysql.Execute(File.ReadAllText(Path.Combine(Root, "db", "schema.sql"))) Then Throw New InvalidOperationException("db/schema.sql does not load")
        If schema <> "base" AndAlso Not App.Database.dbUpdate() Then Throw New InvalidOperationException("the schema upgrade fails")
    End Sub

    Public Shared ReadOnly Property Root As String
        Get
            Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
            While Not File.Exists(Path.Combine(dir, "Attendance.sln"))
                dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))
            End While
            Return dir
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        ToolKit.mysql.Execute("DROP DATABASE " & Name)
        ' the idle pooled connections to the dropped database would hold the server's connection limit
        MySqlConnector.MySqlConnection.ClearAllPools()
    End Sub
End Class
