''' <summary>
''' Calls clsMYOBInterface.GetMYOBDataset directly, with the driver set through
''' TestDatabase.UseCompanyFile. It checks the rows returned on success and the error text on
''' failure.
''' </summary>
Public Class MYOBInterfaceTests

    <Fact>
    Public Sub GetMYOBDatasetReturnsTheRowsOfTheCompanyFile()
        Using database As New TestDatabase()
            database.UseCompanyFile("{MYOAU1001}")
            Dim err As String = "unchanged"

            Dim result As DataSet = New clsMYOBInterface(TestDatabase.ConnectionString).GetMYOBDataset("SELECT CardIdentification, Name FROM Customers ORDER BY CardRecordID", err)

            ' The result table is named "SELECT", and a successful query leaves err untouched.
            Assert.Equal({"CUS001|Harbour Traders Pty Ltd", "CUS002|Blue Gum Cafe", "CUS003|Old Mill Bakery"},
                         result.Tables("SELECT").Rows.Cast(Of DataRow)().Select(Function(row) String.Join("|", row.ItemArray)))
            Assert.Equal("unchanged", err)
        End Using
    End Sub

    <Fact>
    Public Sub GetMYOBDatasetGivesTheDriverManagersMessageForAnUnknownDriver()
        Using database As New TestDatabase()
            database.UseCompanyFile("{NoSuchDriver}")
            Dim err As String = ""

            ' An unknown driver yields Nothing, and err holds a message that names the driver.
            Assert.Null(New clsMYOBInterface(TestDatabase.ConnectionString).GetMYOBDataset("SELECT Name FROM Customers", err))
            Assert.Contains("NoSuchDriver", err)
        End Using
    End Sub

End Class
