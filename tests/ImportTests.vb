''' <summary>
''' Runs the import control against a fresh contacts database for each test and checks the rows it
''' writes. Each test sets the company-file settings through UseCompanyFile, clicks Import with some
''' of the Customers, Suppliers and Employees flags set, then reads the rows back as "|"-joined
''' strings. A test that skips UseCompanyFile has no settings, and that is how it reaches the
''' failure path.
''' </summary>
Public Class ImportTests

    ''' <summary>
    ''' Company rows with their type name, in insertion order, so the expected arrays list companies
    ''' in the order the import adds them.
    ''' </summary>
    Private Const Companies As String = "SELECT c.CompanyCode, c.CompanyName, c.CompanyABN, c.CompanyNote, c.CompanyIsActive, t.CompanyTypeName " &
        "FROM xCompanies c INNER JOIN xCompanyTypes t ON c.CompanyTypeID = t.CompanyTypeID ORDER BY c.CompanyID"
    ''' <summary>
    ''' Resolves each lookup ID of an address back to its name through inner joins, so an address
    ''' with a missing lookup row drops out of the result instead of showing a blank.
    ''' </summary>
    Private Const Addresses As String = "SELECT c.CompanyName, t.CompanyTypeName, a.AddressLine1, a.AddressLine2, s.SuburbName, st.StateName, p.PostcodeNumber, co.CountryName, at.AddressTypeName " &
        "FROM xAddresses a INNER JOIN xCompanies c ON a.CompanyID = c.CompanyID INNER JOIN xCompanyTypes t ON c.CompanyTypeID = t.CompanyTypeID " &
        "INNER JOIN xSuburbs s ON a.SuburbID = s.SuburbID INNER JOIN xStates st ON a.StateID = st.StateID INNER JOIN xPostcodes p ON a.PostcodeID = p.PostcodeID " &
        "INNER JOIN xCountries co ON a.CountryID = co.CountryID INNER JOIN xAddressTypes at ON a.AddressTypeID = at.AddressTypeID ORDER BY a.AddressID"

    <Fact>
    Public Sub ImportCustomersAddsEachActiveCompanyAndItsAddressOnce()
        Using database As New TestDatabase()
            database.UseCompanyFile("{MYOAU1001}")

            ' One click raises ClickImport exactly once here. The repeated click then shows that a
            ' second import adds no duplicate company or address.
            Assert.Equal(1, database.ClickImport(customers:=True))
            database.ClickImport(customers:=True)

            ' The third customer card in the company file is not imported, and only the first
            ' customer gets an address.
            Assert.Equal({"CUS001|Harbour Traders Pty Ltd|51 824 753 556|Imported from MYOB|1|Customer",
                          "CUS002|Blue Gum Cafe|12 004 044 937|Imported from MYOB|1|Customer"}, database.Rows(Companies))
            Assert.Equal({"Harbour Traders Pty Ltd|Customer|12 Wharf St|Level 2|Sydney|NSW|2000|Australia|Physical Address"}, database.Rows(Addresses))
        End Using
    End Sub

    <Fact>
    Public Sub ImportSuppliersAddsSupplierCompaniesBesideCustomersOfTheSameName()
        Using database As New TestDatabase()
            database.UseCompanyFile("{MYOAU1001}")

            database.ClickImport(customers:=True, suppliers:=True)

            ' A customer and a supplier with the same name become two company rows, told apart by
            ' their type, and each gets its own address row.
            Assert.Equal({"CUS001|Harbour Traders Pty Ltd|51 824 753 556|Imported from MYOB|1|Customer",
                          "CUS002|Blue Gum Cafe|12 004 044 937|Imported from MYOB|1|Customer",
                          "SUP001|Southern Paper Co|68 001 234 567|Imported from MYOB|1|Supplier",
                          "SUP002|Harbour Traders Pty Ltd|51 824 753 556|Imported from MYOB|1|Supplier"}, database.Rows(Companies))
            Assert.Equal({"Harbour Traders Pty Ltd|Customer|12 Wharf St|Level 2|Sydney|NSW|2000|Australia|Physical Address",
                          "Southern Paper Co|Supplier|8 Collins St||Melbourne|VIC|3000|Australia|Physical Address",
                          "Harbour Traders Pty Ltd|Supplier|12 Wharf St|Level 2|Sydney|NSW|2000|Australia|Physical Address"}, database.Rows(Addresses))
            ' Three addresses are written, but each state name is stored only once and reused.
            Assert.Equal({"NSW", "VIC"}, database.Rows("SELECT StateName FROM xStates ORDER BY StateID"))
        End Using
    End Sub

    <Fact>
    Public Sub ImportEmployeesAddsActiveEmployeesUnderTheDefaultInternalCompany()
        Using database As New TestDatabase()
            database.UseCompanyFile("{MYOAU1001}")

            database.ClickImport(employees:=True)

            Assert.Equal({"EMP001|John|Smith|Mr|Default|Internal|Default|1|1",
                          "EMP002|Mary|Jones|Ms|Default|Internal|Default|1|1"},
                         database.Rows("SELECT x.ContactCode, x.ContactFirstName, x.ContactLastName, s.SalutationName, c.CompanyName, t.CompanyTypeName, d.DepartmentName, x.ContactIsActive, x.ContactIsEmployee " &
                                       "FROM xContacts x INNER JOIN xSalutation s ON x.SalutationID = s.SalutationID INNER JOIN xCompanies c ON x.CompanyID = c.CompanyID " &
                                       "INNER JOIN xCompanyTypes t ON c.CompanyTypeID = t.CompanyTypeID INNER JOIN xDepartment d ON x.DepartmentID = d.DepartmentID ORDER BY x.ContactID"))

            ' A second run finds the Internal company and the salutations, and adds the employees again.
            database.ClickImport(employees:=True)

            ' After two employee runs there is still one Internal company, with an empty code and
            ' ABN, and the salutations are not duplicated. All four contacts point at that
            ' company.
            Assert.Equal({"|Default||Default Generated|1|Internal"}, database.Rows(Companies))
            Assert.Equal({"Mr", "Ms"}, database.Rows("SELECT SalutationName FROM xSalutation ORDER BY SalutationID"))
            Assert.Equal({"Default", "Default", "Default", "Default"}, database.Rows("SELECT c.CompanyName FROM xContacts x INNER JOIN xCompanies c ON x.CompanyID = c.CompanyID"))
        End Using
    End Sub

    <Fact>
    Public Sub ImportStopsBeforeAnyCompanyWithoutCompanyFileSettingsAndSaysSo()
        Using database As New TestDatabase()
            ' Without company-file settings the import fails at the customers stage, raises no
            ' ClickImport and never reaches the suppliers. The status label carries the failure
            ' text.
            Assert.Equal(0, database.ClickImport(customers:=True, suppliers:=True))
            Assert.StartsWith("Importing Customers failed: ", database.Status)

            ' The address type row is there even though no company was written.
            Assert.Equal({"Physical Address"}, database.Rows("SELECT AddressTypeName FROM xAddressTypes"))
            Assert.Empty(database.Rows("SELECT CompanyName FROM xCompanies"))
        End Using
    End Sub

End Class
