''' <summary>
''' A user control that copies active customer, supplier and employee cards, read through
''' clsMYOBInterface, into local SQL Server tables for companies, addresses and contacts. A click on
''' btnImport runs each import whose flag property is set, always in the order customers, suppliers,
''' employees, and raises ClickImport only when none of them failed. Each import reads its source
''' rows and resolves every lookup value (address type, state, postcode, suburb, country,
''' salutation, department, company type) through a GetIDByName function that returns 0 when absent;
''' where the import inserts that value, it then looks it up again to get the new ID before writing
''' the main record. Every helper opens its own connection from gConnectionString, which the
''' constructor reads from application settings, so no transaction spans a card and rows written
''' before a failure stay in place. Progress is shown on ProgressBar1 and failures in lblStatus.
''' </summary>
Public Class ucMYOBConnection
    ''' <summary>
    ''' Connection string for the local database, set once in the constructor; every lookup and
    ''' insert below opens a fresh connection with it, and each import passes it to clsMYOBInterface
    ''' too.
    ''' </summary>
    Private gConnectionString As String
    ''' <summary>
    ''' Raised by btnImport_Click with the button's own sender and arguments passed through
    ''' unchanged.
    ''' </summary>
    Public Event ClickImport(ByVal sender As Object, ByVal e As System.EventArgs)
    ''' <summary>
    ''' Backing field for DataSetReturn; no other code in this class fills or reads it.
    ''' </summary>
    Dim ds As DataSet
    ''' <summary>
    ''' Backing field for QueryString; no other code in this class reads it.
    ''' </summary>
    Dim strQueryString As String
    
    ''' <summary>
    ''' Import selection flags, all False until the host sets them through the properties below;
    ''' btnImport_Click reads blnCustomers, blnSuppliers and blnEmployees to decide which imports
    ''' run.
    ''' </summary>
    Dim blnCustomers As Boolean = False, blnSuppliers As Boolean = False, blnEmployees As Boolean = False, blnItems As Boolean = False
    Dim dsItems As DataSet

    ''' <summary>
    ''' When True, a click imports employee cards, after any customer and supplier imports have
    ''' succeeded.
    ''' </summary>
    Public Property Employees() As Boolean
        Get
            Return blnEmployees
        End Get
        Set(ByVal value As Boolean)
            blnEmployees = value
        End Set
    End Property

    ''' <summary>
    ''' When True, a click imports supplier cards, after a successful customer import if that is
    ''' also selected.
    ''' </summary>
    Public Property Suppliers() As Boolean
        Get
            Return blnSuppliers
        End Get
        Set(ByVal value As Boolean)
            blnSuppliers = value
        End Set
    End Property

    ''' <summary>
    ''' When True, a click imports customer cards first, before suppliers and employees.
    ''' </summary>
    Public Property Customers() As Boolean
        Get
            Return blnCustomers
        End Get
        Set(ByVal value As Boolean)
            blnCustomers = value
        End Set
    End Property

    Public Property Items() As Boolean
        Get
            Return blnItems
        End Get
        Set(ByVal value As Boolean)
            blnItems = value
        End Set
    End Property

    Public Property QueryString() As String
        Get
            Return strQueryString
        End Get
        Set(ByVal value As String)
            strQueryString = value
        End Set
    End Property

    Public Property DataSetReturn() As DataSet
        Get
            Return ds
        End Get
        Set(ByVal value As DataSet)
            ds = value
        End Set
    End Property

    ''' <summary>
    ''' The setting is read only here; if the "ConnectionString" key is absent the field stays
    ''' Nothing and the problem shows up only when a helper first opens a connection.
    ''' </summary>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        gConnectionString = System.Configuration.ConfigurationManager.AppSettings("ConnectionString")

    End Sub

#Region "Address Type"
    ''' <summary>
    ''' Returns 0 when no row matches. A failed connection or query is thrown on to the caller, so
    ''' it is not taken for "not found". Callers treat any value of 0 or less as "not found" and
    ''' insert the entry.
    ''' </summary>
    Private Function AddressTypeGetIDByName(ByVal strName As String) As Long
        AddressTypeGetIDByName = 0

        Try
            ' LIKE treats % and _ in the value as wildcards, so a name such as "Unit_1" also
            ' matches "Unit-1"; the same holds for every lookup in this class.
            Dim strSQL As String = "SELECT AddressTypeID FROM xAddressTypes WHERE AddressTypeName LIKE @Type"

            Using sqlConnection As New SqlClient.SqlConnection(gConnectionString)
                Dim myCommand As New SqlClient.SqlCommand(strSQL, sqlConnection)
                Dim myReader As SqlClient.SqlDataReader
                sqlConnection.Open()


                With myCommand.Parameters
                    .AddWithValue("@Type", strName).Value = strName
                End With

                myReader = myCommand.ExecuteReader()

                ' When LIKE matches several rows the loop overwrites the result each time, so the
                ' ID of the last row read is returned; every GetIDByName function here works this
                ' way.
                While myReader.Read
                    AddressTypeGetIDByName = myReader(0)
                End While
                myReader.Close()

            End Using
        Catch ex As Exception
            ' Throw with no operand rethrows the original exception with its stack trace intact.
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Adds an address type with AddressTypeShow set to bit 0. It returns True on success; on
    ''' failure it closes the connection and throws a new Exception holding a prefix plus the
    ''' original message, so callers get an exception rather than False and the original exception
    ''' type is not carried along. The other Insert functions below follow this same contract.
    ''' </summary>
    Private Function AddressTypeInsert(ByVal strAddressType As String) As Boolean
        Dim myConnection As New SqlClient.SqlConnection(gConnectionString)

        AddressTypeInsert = True
        Try
            Dim da As New SqlClient.SqlDataAdapter()
            myConnection.Open()
            Dim cmd As New SqlClient.SqlCommand("INSERT INTO xAddressTypes (AddressTypeName, AddressTypeShow) VALUES (@Val1, @Val2)", myConnection)
            With cmd.Parameters
                .Add("@Val1", SqlDbType.VarChar, 50).Value = strAddressType
                .Add("@Val2", SqlDbType.Bit, 1).Value = 0
            End With

            ' The adapter only holds the command; ExecuteNonQuery runs the insert at once and
            ' returns no new ID, which is why callers look the name up again after inserting.
            da.InsertCommand = cmd
            da.InsertCommand.ExecuteNonQuery()
        Catch ex As Exception
            AddressTypeInsert = False
            myConnection.Close()
            Throw New Exception("User Insert: " & ex.Message)
        End Try

        ' Reached only on success, since the failure path closes the connection before throwing.
        myConnection.Close()

    End Function
#End Region
#Region "Company Type"
    ''' <summary>
    ''' Same lookup pattern as AddressTypeGetIDByName against xCompanyTypes. The imports here never
    ''' create a company type, so an absent type reaches CompanyInsert as 0.
    ''' </summary>
    Private Function CompanyTypeGetIDByName(ByVal strName As String) As Long
        CompanyTypeGetIDByName = 0

        Try
            Dim strSQL As String = "SELECT CompanyTypeID FROM xCompanyTypes WHERE CompanyTypeName LIKE @Type"

            Using sqlConnection As New SqlClient.SqlConnection(gConnectionString)
                Dim myCommand As New SqlClient.SqlCommand(strSQL, sqlConnection)
                Dim myReader As SqlClient.SqlDataReader
                sqlConnection.Open()


                With myCommand.Parameters
                    .AddWithValue("@Type", strName).Value = strName
                End With

                myReader = myCommand.ExecuteReader()

                While myReader.Read
                    CompanyTypeGetIDByName = myReader(0)
                End While
                myReader.Close()

            End Using
        Catch ex As Exception
            Throw
        End Try

    End Function

#End Region
#Region "Company"
    ''' <summary>
    ''' Finds a company by name within one company type by joining to xCompanyTypes, so the same
    ''' name under "Customer" and under "Supplier" resolves to two different IDs; 0 when none
    ''' matches.
    ''' </summary>
    Private Function CompanyGetIDByName(ByVal strName As String, ByVal strType As String) As Long
        CompanyGetIDByName = 0

        Try
            Dim strSQL As String = "SELECT xCompanies.CompanyID " & _
                "FROM xCompanies INNER JOIN xCompanyTypes ON xCompanies.CompanyTypeID = xCompanyTypes.CompanyTypeID " & _
                "WHERE (xCompanyTypes.CompanyTypeName LIKE @Type) AND (xCompanies.CompanyName LIKE @Name)"

            Using sqlConnection As New SqlClient.SqlConnection(gConnectionString)
                Dim myCommand As New SqlClient.SqlCommand(strSQL, sqlConnection)
                Dim myReader As SqlClient.SqlDataReader
                sqlConnection.Open()


                With myCommand.Parameters
                    .AddWithValue("@Type", strType).Value = strType
                    .AddWithValue("@Name", strName).Value = strName
                End With

                myReader = myCommand.ExecuteReader()

                While myReader.Read
                    CompanyGetIDByName = myReader(0)
                End While
                myReader.Close()

            End Using
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Returns the IDs of every company of the given type as a DataSet from
    ''' SQLHelper.ExecuteDataSet, or Nothing on any error, with the exception discarded; a caller
    ''' has to test for Nothing before reading Tables(0).
    ''' </summary>
    Private Function CompanyGetIDByType(ByVal strType As String) As DataSet
        Try
            Dim strSQL As String = "SELECT xCompanies.CompanyID " & _
            "FROM xCompanies INNER JOIN xCompanyTypes ON xCompanies.CompanyTypeID = xCompanyTypes.CompanyTypeID " & _
            "WHERE (xCompanyTypes.CompanyTypeName LIKE @Type)"
            Return SQLHelper.ExecuteDataSet(gConnectionString, CommandType.Text, strSQL, New SqlClient.SqlParameter() {New SqlClient.SqlParameter("@Type", strType)})
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#End Region
#Region "State"
    ''' <summary>
    ''' Same lookup pattern against xStates, matching on StateName.
    ''' </summary>
    Private Function StateGetIDByName(ByVal strName As String) As Long
        StateGetIDByName = 0

        Try
            Dim strSQL As String = "SELECT StateID FROM xStates WHERE StateName LIKE @Name"

            Using sqlConnection As New SqlClient.SqlConnection(gConnectionString)
                Dim myCommand As New SqlClient.SqlCommand(strSQL, sqlConnection)
                Dim myReader As SqlClient.SqlDataReader
                sqlConnection.Open()


                With myCommand.Parameters
                    .AddWithValue("@Name", strName).Value = strName
                End With

                myReader = myCommand.ExecuteReader()

                While myReader.Read
                    StateGetIDByName = myReader(0)
                End While
                myReader.Close()

            End Using
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Inserts a state name, bound as VarChar 50.
    ''' </summary>
    Private Function StateInsert(ByVal strName As String) As Boolean
        Dim myConnection As New SqlClient.SqlConnection(gConnectionString)

        StateInsert = True
        Try
            Dim da As New SqlClient.SqlDataAdapter()
            myConnection.Open()
            Dim cmd As New SqlClient.SqlCommand("INSERT INTO xStates (StateName) VALUES (@Val1)", myConnection)
            With cmd.Parameters
                .Add("@Val1", SqlDbType.VarChar, 50).Value = strName
            End With

            da.InsertCommand = cmd
            da.InsertCommand.ExecuteNonQuery()
        Catch ex As Exception
            StateInsert = False
            myConnection.Close()
            Throw New Exception("User Insert: " & ex.Message)
        End Try

        myConnection.Close()

    End Function


#End Region
#Region "Postcode"
    ''' <summary>
    ''' Postcodes are matched and stored as text, so a value such as "0800" keeps its leading zero.
    ''' </summary>
    Private Function PostcodeGetIDByName(ByVal strPostcode As String) As Long
        PostcodeGetIDByName = 0

        Try
            Dim strSQL As String = "SELECT PostcodeID FROM xPostcodes WHERE PostcodeNumber LIKE @Name"

            Using sqlConnection As New SqlClient.SqlConnection(gConnectionString)
                Dim myCommand As New SqlClient.SqlCommand(strSQL, sqlConnection)
                Dim myReader As SqlClient.SqlDataReader
                sqlConnection.Open()


                With myCommand.Parameters
                    .AddWithValue("@Name", strPostcode).Value = strPostcode
                End With

                myReader = myCommand.ExecuteReader()

                While myReader.Read
                    PostcodeGetIDByName = myReader(0)
                End While
                myReader.Close()

            End Using
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Inserts a postcode as VarChar 50 text; its error prefix names xPostcodes.
    ''' </summary>
    Private Function PostcodeInsert(ByVal strNo As String) As Boolean
        Dim myConnection As New SqlClient.SqlConnection(gConnectionString)

        PostcodeInsert = True
        Try
            Dim da As New SqlClient.SqlDataAdapter()
            myConnection.Open()
            Dim cmd As New SqlClient.SqlCommand("INSERT INTO xPostcodes (PostcodeNumber) VALUES (@Val1)", myConnection)
            With cmd.Parameters
                .Add("@Val1", SqlDbType.VarChar, 50).Value = strNo
            End With

            da.InsertCommand = cmd
            da.InsertCommand.ExecuteNonQuery()
        Catch ex As Exception
            PostcodeInsert = False
            myConnection.Close()
            Throw New Exception("xPostcodes Insert: " & ex.Message)
        End Try

        myConnection.Close()

    End Function
#End Region
#Region "Suburb"
    ''' <summary>
    ''' The imports pass the source City column here, so xSuburbs ends up holding city names.
    ''' </summary>
    Private Function SuburbGetIDByName(ByVal strName As String) As Long
        SuburbGetIDByName = 0

        Try
            Dim strSQL As String = "SELECT SuburbID FROM xSuburbs WHERE SuburbName LIKE @Name"

            Using sqlConnection As New SqlClient.SqlConnection(gConnectionString)
                Dim myCommand As New SqlClient.SqlCommand(strSQL, sqlConnection)
                Dim myReader As SqlClient.SqlDataReader
                sqlConnection.Open()


                With myCommand.Parameters
                    .AddWithValue("@Name", strName).Value = strName
                End With

                myReader = myCommand.ExecuteReader()

                While myReader.Read
                    SuburbGetIDByName = myReader(0)
                End While
                myReader.Close()

            End Using
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Inserts a suburb name, bound as VarChar 50.
    ''' </summary>
    Private Function SuburbInsert(ByVal strName As String) As Boolean
        Dim myConnection As New SqlClient.SqlConnection(gConnectionString)

        SuburbInsert = True
        Try
            Dim da As New SqlClient.SqlDataAdapter()
            myConnection.Open()
            Dim cmd As New SqlClient.SqlCommand("INSERT INTO xSuburbs (SuburbName) VALUES (@Val1)", myConnection)
            With cmd.Parameters
                .Add("@Val1", SqlDbType.VarChar, 50).Value = strName
            End With

            da.InsertCommand = cmd
            da.InsertCommand.ExecuteNonQuery()
        Catch ex As Exception
            SuburbInsert = False
            myConnection.Close()
            Throw New Exception("User Insert: " & ex.Message)
        End Try

        myConnection.Close()

    End Function
#End Region
#Region "Country"
    ''' <summary>
    ''' Same lookup pattern against xCountries, matching on CountryName only, so the code stored
    ''' with a country plays no part in finding it.
    ''' </summary>
    Private Function CountryGetIDByName(ByVal strName As String) As Long
        CountryGetIDByName = 0

        Try
            Dim strSQL As String = "SELECT CountryID FROM xCountries WHERE CountryName LIKE @Name"

            Using sqlConnection As New SqlClient.SqlConnection(gConnectionString)
                Dim myCommand As New SqlClient.SqlCommand(strSQL, sqlConnection)
                Dim myReader As SqlClient.SqlDataReader
                sqlConnection.Open()


                With myCommand.Parameters
                    .AddWithValue("@Name", strName).Value = strName
                End With

                myReader = myCommand.ExecuteReader()

                While myReader.Read
                    CountryGetIDByName = myReader(0)
                End While
                myReader.Close()

            End Using
        Catch ex As Exception
            Throw
        End Try

    End Function
    Private Function CountryInsert(ByVal strCode As String, ByVal strName As String) As Boolean
        Dim myConnection As New SqlClient.SqlConnection(gConnectionString)

        CountryInsert = True
        Try
            Dim da As New SqlClient.SqlDataAdapter()
            myConnection.Open()
            Dim cmd As New SqlClient.SqlCommand("INSERT INTO xCountries (CountryName, CountryCode) VALUES (@Val1, @Val2)", myConnection)
            With cmd.Parameters
                .Add("@Val1", SqlDbType.VarChar, 50).Value = strName
                .Add("@Val2", SqlDbType.VarChar, 50).Value = strCode
            End With

            da.InsertCommand = cmd
            da.InsertCommand.ExecuteNonQuery()
        Catch ex As Exception
            CountryInsert = False
            myConnection.Close()
            Throw New Exception("xCountries Insert: " & ex.Message)
        End Try

        myConnection.Close()

    End Function

#End Region
#Region "CompanyInsert"
    ''' <summary>
    ''' Writes one xCompanies row stamped with the current local time as CompanyDate and with
    ''' CompanyIsActive bit 1; text values are bound as VarChar 50 and the type ID as BigInt. No ID
    ''' comes back, so callers re-read it with CompanyGetIDByName.
    ''' </summary>
    Private Function CompanyInsert(ByVal strCode As String, ByVal strName As String, ByVal strABN As String, ByVal blnIsActive As Boolean, ByVal strNote As String, ByVal intCoType As Long, ByVal strWebsite As String) As Boolean
        Dim myConnection As New SqlClient.SqlConnection(gConnectionString)

        CompanyInsert = True
        Try
            Dim da As New SqlClient.SqlDataAdapter()
            myConnection.Open()
            Dim cmd As New SqlClient.SqlCommand("INSERT INTO xCompanies (CompanyCode, CompanyName, CompanyABN, CompanyDate, " & _
                        "CompanyIsActive, CompanyNote, CompanyTypeID, CompanyWebsite) " & _
                                            "VALUES (@Val1, @Val2, @Val3, @Val4, @Val5, @Val6, @Val7, @Val8)", myConnection)
            With cmd.Parameters
                .Add("@Val1", SqlDbType.VarChar, 50).Value = strCode
                .Add("@Val2", SqlDbType.VarChar, 50).Value = strName
                .Add("@Val3", SqlDbType.VarChar, 50).Value = strABN
                .Add("@Val4", SqlDbType.DateTime, 8).Value = Now()
                .Add("@Val5", SqlDbType.Bit, 1).Value = 1
                .Add("@Val6", SqlDbType.VarChar, 50).Value = strNote
                .Add("@Val7", SqlDbType.BigInt, 8).Value = intCoType
                .Add("@Val8", SqlDbType.VarChar, 50).Value = strWebsite
            End With

            da.InsertCommand = cmd
            da.InsertCommand.ExecuteNonQuery()
        Catch ex As Exception
            CompanyInsert = False
            myConnection.Close()
            Throw New Exception("xPostcodes Insert: " & ex.Message)
        End Try

        myConnection.Close()
    End Function
    Private Function AddressInsert(ByVal strLine1 As String, ByVal strLine2 As String, ByVal intTypeID As Long, _
                                   ByVal intSuburbID As Long, ByVal intStateID As Long, ByVal intPostcodeID As Long, _
                                   ByVal intCountryID As Long, ByVal intCoID As Long) As Boolean
        Dim myConnection As New SqlClient.SqlConnection(gConnectionString)

        AddressInsert = True
        Try
            Dim da As New SqlClient.SqlDataAdapter()
            myConnection.Open()
            Dim cmd As New SqlClient.SqlCommand("INSERT INTO xAddresses (AddressLine1, AddressLine2, SuburbID, StateID, AddressTypeID, PostcodeID, CountryID, CompanyID) " & _
                                        "VALUES (@Val1, @Val2, @Val3, @Val4, @Val5, @Val6, @Val7, @Val8)", myConnection)
            With cmd.Parameters
                .Add("@Val1", SqlDbType.VarChar, 50).Value = strLine1
                .Add("@Val2", SqlDbType.VarChar, 50).Value = strLine2
                .Add("@Val3", SqlDbType.BigInt, 8).Value = intSuburbID
                .Add("@Val4", SqlDbType.BigInt, 8).Value = intStateID
                .Add("@Val5", SqlDbType.BigInt, 8).Value = intTypeID
                .Add("@Val6", SqlDbType.BigInt, 8).Value = intPostcodeID
                .Add("@Val7", SqlDbType.BigInt, 8).Value = intCountryID
                .Add("@Val8", SqlDbType.BigInt, 8).Value = intCoID
            End With

            da.InsertCommand = cmd
            da.InsertCommand.ExecuteNonQuery()
        Catch ex As Exception
            AddressInsert = False
            myConnection.Close()
            Throw New Exception("xPostcodes Insert: " & ex.Message)
        End Try

        myConnection.Close()

    End Function
#End Region
#Region "Functions"
    ''' <summary>
    ''' Imports active, non-individual customers as companies of type "Customer", each with at most
    ''' one physical address. Customers whose name already exists as a Customer company are skipped,
    ''' so running it again adds no duplicates. An error ends the import, shows its message in the
    ''' status label and returns False; True when every card is done.
    ''' </summary>
    Private Function ImportCustomersFromMYOB() As Boolean
        ' Built per call and used only for the source queries; every write goes through this
        ' class's own helpers.
        Dim MYOB As New clsMYOBInterface(gConnectionString)
        Dim dsAdd, dsData As DataSet
        Dim lngAddressType As Long = 0, lngCountryID As Long, lngSuburbID As Long, lngPostcodeID As Long, lngStateID As Long
        Dim lngType As Long
        Dim lngCompanyID As Long
        Dim strError As String = ""

        Dim strSQL As String

        Try
            ' The physical address type is resolved once, before the loop, and the same ID is
            ' reused for every address written.
            lngAddressType = AddressTypeGetIDByName("Physical Address")
            If lngAddressType <= 0 Then
                AddressTypeInsert("Physical Address")
                lngAddressType = AddressTypeGetIDByName("Physical Address")
            End If

            strSQL = "SELECT * FROM Customers WHERE IsIndividual ='N' AND IsInactive ='N'"
            ' GetMYOBDataset reports problems through its strError argument; only a non-empty
            ' strError is treated as failure here.
            dsData = MYOB.GetMYOBDataset(strSQL, strError)
            If Not String.IsNullOrEmpty(strError) Then
                Throw New Exception(strError)
            End If

            ProgressBar1.Minimum = 0
            ProgressBar1.Value = 0
            ' Maximum equals the row count and each card steps once, so 40 cards give 40 steps
            ' ending at 40.
            ProgressBar1.Maximum = dsData.Tables(0).Rows.Count
            ProgressBar1.Step = 1

            ' Looked up once and never inserted here; if no "Customer" type exists, 0 is passed as
            ' the type ID to every CompanyInsert.
            lngType = CompanyTypeGetIDByName("Customer")

            For i = 0 To dsData.Tables(0).Rows.Count - 1
                ProgressBar1.PerformStep()
                ' Pauses 10 ms per card on the calling thread, so 500 cards add at least 5
                ' seconds.
                System.Threading.Thread.Sleep(10)

                ' Existence is checked by name within the Customer type only, so a card whose name
                ' is already there is skipped entirely, address included.
                lngCompanyID = CompanyGetIDByName(dsData.Tables(0).Rows(i).Item("Name"), "Customer")

                If lngCompanyID <= 0 Then
                    ' Reads the card's addresses by CardRecordID; only Rows(0) is used below, so
                    ' any further addresses for the card are not imported.
                    strSQL = "SELECT Street, StreetLine1, City, State, Postcode, Country FROM Address WHERE CardRecordID = " & dsData.Tables(0).Rows(i).Item("CardRecordID")
                    dsAdd = MYOB.GetMYOBDataset(strSQL, strError)

                    ' With no address row the company is still inserted, just without an address,
                    ' in the Else branch.
                    If dsAdd.Tables(0).Rows.Count > 0 Then

                        ' Each address part follows the same steps: look up, insert when the
                        ' result is 0 or less, then look up again to get the new ID.
                        lngStateID = StateGetIDByName(dsAdd.Tables(0).Rows(0).Item("State"))
                        If lngStateID <= 0 Then
                            StateInsert(dsAdd.Tables(0).Rows(0).Item("State"))
                            lngStateID = StateGetIDByName(dsAdd.Tables(0).Rows(0).Item("State"))
                        End If

                        lngPostcodeID = PostcodeGetIDByName(dsAdd.Tables(0).Rows(0).Item("Postcode"))
                        If lngPostcodeID <= 0 Then
                            PostcodeInsert(dsAdd.Tables(0).Rows(0).Item("Postcode"))
                            lngPostcodeID = PostcodeGetIDByName(dsAdd.Tables(0).Rows(0).Item("Postcode"))
                        End If

                        lngSuburbID = SuburbGetIDByName(dsAdd.Tables(0).Rows(0).Item("City"))
                        If lngSuburbID <= 0 Then
                            SuburbInsert(dsAdd.Tables(0).Rows(0).Item("City"))
                            lngSuburbID = SuburbGetIDByName(dsAdd.Tables(0).Rows(0).Item("City"))
                        End If

                        lngCountryID = CountryGetIDByName(dsAdd.Tables(0).Rows(0).Item("Country"))
                        If lngCountryID <= 0 Then
                            ' New countries always get the code "1".
                            CountryInsert("1", dsAdd.Tables(0).Rows(0).Item("Country"))
                            lngCountryID = CountryGetIDByName(dsAdd.Tables(0).Rows(0).Item("Country"))
                        End If

                        'Company
                        CompanyInsert(dsData.Tables(0).Rows(i).Item("CardIdentification"), dsData.Tables(0).Rows(i).Item("Name"), _
                                    dsData.Tables(0).Rows(i).Item("ABN"), True, "Imported from MYOB", lngType, "")

                        ' Re-read because CompanyInsert returns no ID, and the address row needs
                        ' it as its CompanyID.
                        lngCompanyID = CompanyGetIDByName(dsData.Tables(0).Rows(i).Item("Name"), "Customer")

                        ' Street fills AddressLine1 and StreetLine1 fills AddressLine2.
                        AddressInsert(dsAdd.Tables(0).Rows(0).Item("Street"), dsAdd.Tables(0).Rows(0).Item("StreetLine1"), lngAddressType, _
                            lngSuburbID, lngStateID, lngPostcodeID, lngCountryID, lngCompanyID)
                    Else
                        CompanyInsert(dsData.Tables(0).Rows(i).Item("CardIdentification"), dsData.Tables(0).Rows(i).Item("Name"), _
                                    dsData.Tables(0).Rows(i).Item("ABN"), True, "Imported from MYOB", lngType, "")
                    End If
                End If
            Next
            ' Set only after the whole loop; an exception skips it and leaves the function's
            ' default False, which btnImport_Click uses to stop.
            ImportCustomersFromMYOB = True
        Catch ex As Exception
            ' Cards written before the failure stay in the database, so a later run skips them by
            ' name and carries on with the rest.
            lblStatus.Text = "Importing Customers failed: " & ex.Message
        End Try

    End Function
    ''' <summary>
    ''' Same flow as ImportCustomersFromMYOB, but reads active non-individual supplier cards and
    ''' files them under company type "Supplier". Because the existence check is scoped to that
    ''' type, a supplier sharing a name with an imported customer is still added as a separate
    ''' company.
    ''' </summary>
    Private Function ImportSuppliersFromMYOB() As Boolean
        Dim MYOB As New clsMYOBInterface(gConnectionString)
        Dim dsAdd, dsData As DataSet
        Dim lngAddressType As Long = 0, lngCountryID As Long, lngSuburbID As Long, lngPostcodeID As Long, lngStateID As Long
        Dim lngType As Long
        Dim lngCompanyID As Long
        Dim strError As String = ""

        Dim strSQL As String

        Try
            lngAddressType = AddressTypeGetIDByName("Physical Address")
            If lngAddressType <= 0 Then
                AddressTypeInsert("Physical Address")
                lngAddressType = AddressTypeGetIDByName("Physical Address")
            End If

            strSQL = "SELECT * FROM Suppliers WHERE IsIndividual ='N' AND IsInactive ='N'"
            dsData = MYOB.GetMYOBDataset(strSQL, strError)
            If Not String.IsNullOrEmpty(strError) Then
                Throw New Exception(strError)
            End If

            ProgressBar1.Minimum = 0
            ProgressBar1.Value = 0
            ProgressBar1.Maximum = dsData.Tables(0).Rows.Count
            ProgressBar1.Step = 1

            ' As with customers, an absent "Supplier" type gives 0 as the type ID for every
            ' insert.
            lngType = CompanyTypeGetIDByName("Supplier")

            For i = 0 To dsData.Tables(0).Rows.Count - 1
                ProgressBar1.PerformStep()
                System.Threading.Thread.Sleep(10)

                ' Skips cards whose name already exists as a Supplier company, so reruns add only
                ' new suppliers.
                lngCompanyID = CompanyGetIDByName(dsData.Tables(0).Rows(i).Item("Name"), "Supplier")

                If lngCompanyID <= 0 Then
                    strSQL = "SELECT Street, StreetLine1, City, State, Postcode, Country FROM Address WHERE CardRecordID = " & dsData.Tables(0).Rows(i).Item("CardRecordID")
                    dsAdd = MYOB.GetMYOBDataset(strSQL, strError)

                    If dsAdd.Tables(0).Rows.Count > 0 Then

                        lngStateID = StateGetIDByName(dsAdd.Tables(0).Rows(0).Item("State"))
                        If lngStateID <= 0 Then
                            StateInsert(dsAdd.Tables(0).Rows(0).Item("State"))
                            lngStateID = StateGetIDByName(dsAdd.Tables(0).Rows(0).Item("State"))
                        End If

                        lngPostcodeID = PostcodeGetIDByName(dsAdd.Tables(0).Rows(0).Item("Postcode"))
                        If lngPostcodeID <= 0 Then
                            PostcodeInsert(dsAdd.Tables(0).Rows(0).Item("Postcode"))
                            lngPostcodeID = PostcodeGetIDByName(dsAdd.Tables(0).Rows(0).Item("Postcode"))
                        End If

                        lngSuburbID = SuburbGetIDByName(dsAdd.Tables(0).Rows(0).Item("City"))
                        If lngSuburbID <= 0 Then
                            SuburbInsert(dsAdd.Tables(0).Rows(0).Item("City"))
                            lngSuburbID = SuburbGetIDByName(dsAdd.Tables(0).Rows(0).Item("City"))
                        End If

                        lngCountryID = CountryGetIDByName(dsAdd.Tables(0).Rows(0).Item("Country"))
                        If lngCountryID <= 0 Then
                            CountryInsert("1", dsAdd.Tables(0).Rows(0).Item("Country"))
                            lngCountryID = CountryGetIDByName(dsAdd.Tables(0).Rows(0).Item("Country"))
                        End If

                        'Company
                        CompanyInsert(dsData.Tables(0).Rows(i).Item("CardIdentification"), dsData.Tables(0).Rows(i).Item("Name"), _
                                   dsData.Tables(0).Rows(i).Item("ABN"), True, "Imported from MYOB", lngType, "")

                        ' Re-read to get the new company's ID for the address row, since
                        ' CompanyInsert returns none.
                        lngCompanyID = CompanyGetIDByName(dsData.Tables(0).Rows(i).Item("Name"), "Supplier")

                        'Address
                        AddressInsert(dsAdd.Tables(0).Rows(0).Item("Street"), dsAdd.Tables(0).Rows(0).Item("StreetLine1"), lngAddressType, _
                            lngSuburbID, lngStateID, lngPostcodeID, lngCountryID, lngCompanyID)
                    Else
                        CompanyInsert(dsData.Tables(0).Rows(i).Item("CardIdentification"), dsData.Tables(0).Rows(i).Item("Name"), _
                                   dsData.Tables(0).Rows(i).Item("ABN"), True, "Imported from MYOB", lngType, "")
                    End If
                End If
            Next
            ' Reached only when every supplier card has been processed; otherwise the default
            ' False is returned.
            ImportSuppliersFromMYOB = True
        Catch ex As Exception
            ' Suppliers written before the failure remain and are skipped by name on the next run.
            lblStatus.Text = "Importing Suppliers failed: " & ex.Message
        End Try

    End Function
#End Region
#Region "Salutation"
    ''' <summary>
    ''' Same lookup pattern against xSalutation, matching on SalutationName.
    ''' </summary>
    Private Function SalutationGetIDByName(ByVal strName As String) As Long
        SalutationGetIDByName = 0

        Try
            Dim strSQL As String = "SELECT SalutationID FROM xSalutation WHERE SalutationName LIKE @Name"

            Using sqlConnection As New SqlClient.SqlConnection(gConnectionString)
                Dim myCommand As New SqlClient.SqlCommand(strSQL, sqlConnection)
                Dim myReader As SqlClient.SqlDataReader
                sqlConnection.Open()


                With myCommand.Parameters
                    .AddWithValue("@Name", strName).Value = strName
                End With

                myReader = myCommand.ExecuteReader()

                While myReader.Read
                    SalutationGetIDByName = myReader(0)
                End While
                myReader.Close()

            End Using
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Inserts a salutation name, bound as VarChar 50; used to create "Mr" or "Ms" on first need.
    ''' </summary>
    Private Function SalutationInsert(ByVal strName As String) As Boolean
        Dim myConnection As New SqlClient.SqlConnection(gConnectionString)

        SalutationInsert = True
        Try
            Dim da As New SqlClient.SqlDataAdapter()
            myConnection.Open()
            Dim cmd As New SqlClient.SqlCommand("INSERT INTO xSalutation (SalutationName) VALUES (@Val1)", myConnection)
            With cmd.Parameters
                .Add("@Val1", SqlDbType.VarChar, 50).Value = strName
            End With

            da.InsertCommand = cmd
            da.InsertCommand.ExecuteNonQuery()
        Catch ex As Exception
            SalutationInsert = False
            myConnection.Close()
            Throw New Exception("Salutation Insert: " & ex.Message)
        End Try

        myConnection.Close()

    End Function
#End Region
#Region "Department"
    ''' <summary>
    ''' Same lookup pattern against xDepartment, matching on DepartmentName.
    ''' </summary>
    Private Function DepartmentGetIDByName(ByVal strName As String) As Long
        DepartmentGetIDByName = 0

        Try
            Dim strSQL As String = "SELECT DepartmentID FROM xDepartment WHERE DepartmentName LIKE @Name"

            Using sqlConnection As New SqlClient.SqlConnection(gConnectionString)
                Dim myCommand As New SqlClient.SqlCommand(strSQL, sqlConnection)
                Dim myReader As SqlClient.SqlDataReader
                sqlConnection.Open()


                With myCommand.Parameters
                    .AddWithValue("@Name", strName).Value = strName
                End With

                myReader = myCommand.ExecuteReader()

                While myReader.Read
                    DepartmentGetIDByName = myReader(0)
                End While
                myReader.Close()

            End Using
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Inserts a department with its code and name; the employee import passes "Default" for both.
    ''' </summary>
    Private Function DepartmentInsert(ByVal strCode As String, ByVal strName As String) As Boolean
        Dim myConnection As New SqlClient.SqlConnection(gConnectionString)

        DepartmentInsert = True
        Try
            Dim da As New SqlClient.SqlDataAdapter()
            myConnection.Open()
            Dim cmd As New SqlClient.SqlCommand("INSERT INTO xDepartment (DepartmentCode, DepartmentName) VALUES (@Val1, @Val2)", myConnection)
            With cmd.Parameters
                .Add("@Val1", SqlDbType.VarChar, 50).Value = strCode
                .Add("@Val2", SqlDbType.VarChar, 50).Value = strName
            End With

            da.InsertCommand = cmd
            da.InsertCommand.ExecuteNonQuery()
        Catch ex As Exception
            DepartmentInsert = False
            myConnection.Close()
            Throw New Exception("xDepartment Insert: " & ex.Message)
        End Try

        myConnection.Close()

    End Function
#End Region
#Region "EmployeesInsert"
    ''' <summary>
    ''' Writes one xContacts row marked as an active employee, with ContactIsActive and
    ''' ContactIsEmployee both bit 1. Position, initials, both phones, mobile, fax and email go in
    ''' as empty strings and the note is fixed text. The sixteen placeholders map in order to the
    ''' sixteen columns listed.
    ''' </summary>
    Private Function EmployeesInsert(ByVal strCode As String, ByVal strFirstName As String, ByVal strLastName As String, _
                                ByVal lngSalutationID As Long, ByVal lngCompanyID As Long, ByVal lngDepartmentID As Long) As Boolean
        Dim myConnection As New SqlClient.SqlConnection(gConnectionString)
        EmployeesInsert = True
        Try
            Dim da As New SqlClient.SqlDataAdapter()
            myConnection.Open()
            Dim cmd As New SqlClient.SqlCommand("INSERT INTO xContacts (ContactCode, ContactPosition, ContactFirstName, ContactLastName, ContactInitials, ContactPhone1, " & _
                                    "ContactPhone2, ContactMobile, ContactFax, ContactEmail, ContactNote, ContactIsActive, SalutationID, CompanyID, DepartmentID, ContactIsEmployee) " & _
                                    "VALUES (@Val1, @Val2, @Val3, @Val4, @Val5, @Val6, @Val7, @Val8,@Val9,@Val10, @Val11, @Val12, @Val13, @Val14, @Val15, @Val16)", myConnection)
            With cmd.Parameters
                .Add("@Val1", SqlDbType.VarChar, 50).Value = strCode
                .Add("@Val2", SqlDbType.VarChar, 50).Value = ""
                .Add("@Val3", SqlDbType.VarChar, 50).Value = strFirstName
                .Add("@Val4", SqlDbType.VarChar, 50).Value = strLastName
                .Add("@Val5", SqlDbType.VarChar, 50).Value = ""
                .Add("@Val6", SqlDbType.VarChar, 50).Value = ""
                .Add("@Val7", SqlDbType.VarChar, 50).Value = ""
                .Add("@Val8", SqlDbType.VarChar, 50).Value = ""
                .Add("@Val9", SqlDbType.VarChar, 50).Value = ""
                .Add("@Val10", SqlDbType.VarChar, 50).Value = ""
                .Add("@Val11", SqlDbType.VarChar, 50).Value = "Import From MYOB"
                .Add("@Val12", SqlDbType.Bit, 1).Value = 1
                .Add("@Val13", SqlDbType.BigInt, 8).Value = lngSalutationID
                .Add("@Val14", SqlDbType.BigInt, 8).Value = lngCompanyID
                .Add("@Val15", SqlDbType.BigInt, 8).Value = lngDepartmentID
                .Add("@Val16", SqlDbType.Bit, 1).Value = 1
            End With

            da.InsertCommand = cmd
            da.InsertCommand.ExecuteNonQuery()
        Catch ex As Exception
            EmployeesInsert = False
            myConnection.Close()
            Throw New Exception("xPostcodes Insert: " & ex.Message)
        End Try

        myConnection.Close()

    End Function
#End Region
#Region "ImportEmployeesFromMYOB"
    ''' <summary>
    ''' Imports active individual employee cards as contacts that all belong to one internal company
    ''' and the Default department, with a salutation chosen from the card's gender. No
    ''' existing-contact check is made, so each run inserts every selected card again. Returns True
    ''' only when all cards are written; otherwise the status label shows the message and the
    ''' default False is returned.
    ''' </summary>
    Private Function ImportEmployeesFromMYOB() As Boolean
        Dim MYOB As New clsMYOBInterface(gConnectionString)
        Dim dsInternal, dsData As DataSet
        Dim lngCompany As Long, lngDepartment, lngSalutation As Long, lngType As Long
        Dim strError As String = ""
        Dim strSQL As String

        Try
            strSQL = "SELECT * FROM Employees WHERE IsIndividual ='Y' AND IsInactive ='N'"
            dsData = MYOB.GetMYOBDataset(strSQL, strError)
            If Not String.IsNullOrEmpty(strError) Then
                Throw New Exception(strError)
            End If

            ProgressBar1.Minimum = 0
            ProgressBar1.Value = 0
            ProgressBar1.Maximum = dsData.Tables(0).Rows.Count
            ProgressBar1.Step = 1

            ' If no "Internal" type exists this is 0, and a Default company created below is
            ' inserted with type 0.
            lngType = CompanyTypeGetIDByName("Internal")

            ' The first company of type Internal is used; when there is none, a company named
            ' "Default" is created and then looked up by name under the Internal type.
            dsInternal = CompanyGetIDByType("Internal")
            If dsInternal.Tables(0).Rows.Count <= 0 Then
                CompanyInsert("", "Default", "", True, "Default Generated", lngType, "")
                lngCompany = CompanyGetIDByName("Default", "Internal")
            Else
                lngCompany = dsInternal.Tables(0).Rows(0).Item("CompanyID")
            End If

            ' The Default department is resolved once and shared by every employee imported in
            ' this run.
            lngDepartment = DepartmentGetIDByName("Default")
            If lngDepartment = 0 Then
                DepartmentInsert("Default", "Default")
                lngDepartment = DepartmentGetIDByName("Default")
            End If

            ' This check runs after the department step, so a Default department may already have
            ' been created when it throws. It fires when no Default company can be found under the
            ' Internal type after the insert.
            If lngCompany <= 0 Then
                Throw New Exception("No Internal company to add the employees to")
            End If

            'add employee
            For i = 0 To dsData.Tables(0).Rows.Count - 1
                ' One step per card, matching the Maximum set above.
                ProgressBar1.PerformStep()
                System.Threading.Thread.Sleep(10)

                ' Only "M" maps to "Mr"; any other Gender value, including blank, maps to "Ms",
                ' and each salutation is created the first time it is needed.
                If dsData.Tables(0).Rows(i).Item("Gender") = "M" Then
                    lngSalutation = SalutationGetIDByName("Mr")
                    If lngSalutation = 0 Then
                        SalutationInsert("Mr")
                        lngSalutation = SalutationGetIDByName("Mr")
                    End If
                Else
                    lngSalutation = SalutationGetIDByName("Ms")
                    If lngSalutation = 0 Then
                        SalutationInsert("Ms")
                        lngSalutation = SalutationGetIDByName("Ms")
                    End If
                End If

                ' Every employee receives the same company and department IDs, resolved before the
                ' loop.
                EmployeesInsert(dsData.Tables(0).Rows(i).Item("CardIdentification"), dsData.Tables(0).Rows(i).Item("FirstName"), _
                        dsData.Tables(0).Rows(i).Item("LastName"), lngSalutation, lngCompany, lngDepartment)
            Next
            ' Set only after the loop completes; an exception skips it.
            ImportEmployeesFromMYOB = True
        Catch ex As Exception
            lblStatus.Text = "Importing Employees failed: " & ex.Message
        End Try

    End Function
#End Region

#Region "Buttons"
    ''' <summary>
    ''' Runs the selected imports in a fixed order on the UI thread. A False from any import exits
    ''' at once, so the later imports are not attempted even when their flags are set.
    ''' </summary>
    Private Sub btnImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnImport.Click
        If blnCustomers Then
            lblStatus.Text = "Importing Customers...  Please Wait..."
            ' Pauses 100 ms before each import begins.
            System.Threading.Thread.Sleep(100)
            If Not ImportCustomersFromMYOB() Then Exit Sub
        End If
        If blnSuppliers Then
            lblStatus.Text = "Importing Suppliers...  Please Wait..."
            System.Threading.Thread.Sleep(100)
            ' Reached only if the customer import was not selected or returned True.
            If Not ImportSuppliersFromMYOB() Then Exit Sub
        End If
        If blnEmployees Then
            lblStatus.Text = "Importing Employees...  Please Wait..."
            System.Threading.Thread.Sleep(100)
            ' Reached only if every earlier selected import returned True.
            If Not ImportEmployeesFromMYOB() Then Exit Sub
        End If

        ' This is raised only when every selected import succeeded. A failed import leaves its
        ' message in the status label and the click ends there.
        RaiseEvent ClickImport(sender, e)

    End Sub

#End Region


End Class
