' The tests share one port, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A fresh contacts database for one test: the SQL Server stand-in from stubs/, started on the port of
''' the ConnectionString setting with the schema from src/, beside a company file made by the
''' company-file stand-in's script.
''' </summary>
Public NotInheritable Class TestDatabase
    Implements IDisposable

    Public Shared ReadOnly ConnectionString As String = Configuration.ConfigurationManager.AppSettings("ConnectionString")
    Public ReadOnly CompanyFile As String
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "ucMYOBConnection-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly server As Process
    ''' <summary>What the control's status label said after the last click.</summary>
    Public Status As String

    Public Sub New()
        Dim root As String = AppDomain.CurrentDomain.BaseDirectory
        While Not Directory.Exists(Path.Combine(root, "stubs"))
            root = Path.GetDirectoryName(root.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Directory.CreateDirectory(folder)
        CompanyFile = Path.Combine(folder, "company.db")
        Process.Start("sqlite3", Quote(CompanyFile) & " "".read " & Path.Combine(root, "stubs", "CompanyFile.sql") & """").WaitForExit()

        Dim port As String = New SqlClient.SqlConnectionStringBuilder(ConnectionString).DataSource.Split(","c)(1)
        Dim standIn As String = Path.Combine(root, "stubs", "SqlServer", "bin", "Debug", "net10.0", "SqlServerStandIn.dll")
        Dim start As New ProcessStartInfo("dotnet", String.Join(" ", Quote(standIn), port, Quote(Path.Combine(folder, "contacts.db")), Quote(Path.Combine(root, "src", "ContactsSchema.sql"))))
        start.UseShellExecute = False
        start.RedirectStandardOutput = True
        server = Process.Start(start)
        server.StandardOutput.ReadLine()
    End Sub

    ''' <summary>Points the company-file settings in xConfigurations at the sample company file.</summary>
    Public Sub UseCompanyFile(driver As String)
        For Each setting As String() In {New String() {"MYOBDriver", driver}, New String() {"MYOBDatabase", CompanyFile}}
            Using connection As New SqlClient.SqlConnection(ConnectionString)
                Dim command As New SqlClient.SqlCommand("INSERT INTO xConfigurations (ConfigurationKey, ConfigurationValue) VALUES (@Key, @Value)", connection)
                command.Parameters.AddWithValue("@Key", setting(0))
                command.Parameters.AddWithValue("@Value", setting(1))
                connection.Open()
                command.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ''' <summary>Each row of a query, its values joined by "|".</summary>
    Public Function Rows(sql As String) As String()
        Dim table As New DataTable()
        Using adapter As New SqlClient.SqlDataAdapter(sql, ConnectionString)
            adapter.Fill(table)
        End Using
        Return table.Rows.Cast(Of DataRow)().Select(Function(row) String.Join("|", row.ItemArray)).ToArray()
    End Function

    ''' <summary>
    ''' Hosts the control on a shown form, as a host program does, sets its flags and clicks Import.
    ''' Returns how often the control raised ClickImport.
    ''' </summary>
    Public Function ClickImport(Optional customers As Boolean = False, Optional suppliers As Boolean = False, Optional employees As Boolean = False) As Integer
        Dim raised As Integer = 0
        Using form As New Form()
            Dim control As New ucMYOBConnection()
            control.Customers = customers
            control.Suppliers = suppliers
            control.Employees = employees
            AddHandler control.ClickImport, Sub(sender, e) raised += 1
            form.Controls.Add(control)
            form.Show()
            CType(control.Controls("btnImport"), Button).PerformClick()
            Status = control.Controls("lblStatus").Text
            form.Close()
        End Using
        Return raised
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
        server.WaitForExit()
        SqlClient.SqlConnection.ClearAllPools()
        Directory.Delete(folder, True)
    End Sub

    Private Shared Function Quote(text As String) As String
        Return """" & text & """"
    End Function

End Class
