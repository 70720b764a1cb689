''' <summary>
''' An example host: a form with the import control, all three imports chosen. It says in its title
''' and on the console when the import has finished.
''' </summary>
Public Class MainForm
    Inherits Form

    Private WithEvents Import As New ucMYOBConnection.ucMYOBConnection()

    Public Sub New()
        Text = "Import from the company file"
        ClientSize = New Size(Import.Width, Import.Height)
        Import.Dock = DockStyle.Fill
        Import.Customers = True
        Import.Suppliers = True
        Import.Employees = True
        Controls.Add(Import)
    End Sub

    Private Sub Import_ClickImport(ByVal sender As Object, ByVal e As EventArgs) Handles Import.ClickImport
        Text = "Import finished"
        Console.WriteLine("Import finished")
    End Sub

    <STAThread>
    Public Shared Sub Main()
        Application.Run(New MainForm())
    End Sub

End Class
