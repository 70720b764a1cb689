' Runs a caller-supplied SQL query against an ODBC accounting data source and returns the rows as
' a DataSet, reporting failure through a ByRef error string rather than by throwing.
' GetMYOBDataset opens the shared connection through ConnectingToMYOB, fills the DataSet and
' closes the connection again in its Finally block. ConnectingToMYOB builds the ODBC connection
' string from configuration rows read through SQLHelper or from app settings. ODBC failures become
' text in GetADONETError, which may look up a description over the same connection.
Option Strict Off
Option Explicit On

Imports System
Imports System.Data
Imports System.Configuration
Imports System.Data.Odbc

Public Class clsMYOBInterface

    ''' <summary>
    ''' One connection object serves every call on this instance; it is opened for each query and
    ''' closed afterwards, so concurrent calls on one instance would share it.
    ''' </summary>
    Private m_objOdbcConn As OdbcConnection = New OdbcConnection
    Private strConnection As String
    ''' <summary>
    ''' Only this initializer sets the flag, so ConnectingToMYOB reads its settings from the
    ''' xConfigurations table.
    ''' </summary>
    Private blnUseSQL As Boolean = True
    Private intDiscountDays As Integer
    Private intBalanceDueDays As Integer
    Private intPaymentIsDue As Integer
    ''' <summary>
    ''' Points at the database holding xConfigurations, which is queried through SQLHelper, not at
    ''' the ODBC source itself.
    ''' </summary>
    Private gConnectionString As String

    Public Sub New(ByVal ConnectionString As String)
        MyBase.New()

        gConnectionString = ConnectionString
    End Sub

    ''' <summary>
    ''' On failure this returns Nothing and sets strError; on success strError is left as the caller
    ''' passed it.
    ''' </summary>
    Public Function GetMYOBDataset(ByVal strQry As String, ByRef strError As String) As DataSet
        Dim strConnError As String
        strConnError = ""

        Try
            ' When opening fails, the Finally block still runs DisconnectMYOB, which closes a
            ' connection that never opened.
            If ConnectingToMYOB(strConnError) = False Then
                strError = strConnError
                Return Nothing
            End If

            Dim ds As DataSet = New DataSet()
            Dim cmdSelect As OdbcCommand = New OdbcCommand(strQry, m_objOdbcConn)
            Dim daSelect As OdbcDataAdapter = New OdbcDataAdapter()
            daSelect.SelectCommand = cmdSelect

            ' Rows land in a table named "SELECT", so callers read ds.Tables("SELECT") or
            ' Tables(0).
            daSelect.Fill(ds, "SELECT")

            Return ds
        Catch dataExcept As DataException
            strError = dataExcept.Message
            Return Nothing
        Catch ex As Exception
            strError = ex.Message
            Return Nothing
        Finally
            ' The close status goes into the local strConnError, so a failure to close never
            ' reaches the caller.
            DisconnectMYOB(strConnError)
        End Try
    End Function

    Private Function ConnectingToMYOB(ByRef strError As String) As Boolean
        Dim strConn As String = ""
        Dim strDBLocation As String = ""
        Dim strMYOBLocation As String = ""
        Dim strMYOBKEY As String = ""
        Dim strMYOBPassword As String = ""
        Dim strMYOBUser As String = ""
        Dim strProvider As String = ""

        Dim strQry2 As String = ""
        Dim dsSQLConnections As DataSet
        Dim intRow As Integer

        If blnUseSQL Then
            strQry2 = "SELECT ConfigurationKey, ConfigurationValue FROM xConfigurations WHERE (ConfigurationKey LIKE 'MYOB%') ORDER BY ConfigurationKey"
            dsSQLConnections = SQLHelper.ExecuteDataSet(gConnectionString, CommandType.Text, strQry2, Nothing)

            ' Keys not listed below are ignored. A missing key leaves its value empty, and if a
            ' key appears twice, the later row in key order wins.
            For intRow = 0 To dsSQLConnections.Tables(0).Rows.Count - 1
                Select Case dsSQLConnections.Tables(0).Rows(intRow)("ConfigurationKey")
                    Case "MYOBDatabase"
                        strDBLocation = dsSQLConnections.Tables(0).Rows(intRow)("ConfigurationValue")
                    Case "MYOBExecutable"
                        strMYOBLocation = dsSQLConnections.Tables(0).Rows(intRow)("ConfigurationValue")
                    Case "MYOBKEY"
                        strMYOBKEY = dsSQLConnections.Tables(0).Rows(intRow)("ConfigurationValue")
                    Case "MYOBUser"
                        strMYOBUser = dsSQLConnections.Tables(0).Rows(intRow)("ConfigurationValue")
                    Case "MYOBPassword"
                        strMYOBPassword = dsSQLConnections.Tables(0).Rows(intRow)("ConfigurationValue")
                    Case "MYOBDriver"
                        strProvider = dsSQLConnections.Tables(0).Rows(intRow)("ConfigurationValue")
                End Select
            Next
        Else
            strMYOBLocation = ConfigurationManager.AppSettings("MYOBExecutable")
            strDBLocation = ConfigurationManager.AppSettings("MYOBDatabase")
            strMYOBKEY = ConfigurationManager.AppSettings("MYOBKEY")
            ' The app-settings key for the user is MYOBUserID, while the table key is MYOBUser.
            strMYOBUser = ConfigurationManager.AppSettings("MYOBUserID")
            strMYOBPassword = ConfigurationManager.AppSettings("MYOBPassword")
            strProvider = "Driver={MYOAU1001}"
        End If

        ' A non-empty executable path gives read-write access with HOST_EXE_PATH set. An empty
        ' path gives read-only access and no host path.
        If strMYOBLocation.Length > 0 Then
            strConn = "Driver=" & strProvider & ";Database=" & strDBLocation & ";TYPE=MYOB;UID=" & strMYOBUser & ";PWD=" & strMYOBPassword & ";KEY=" & strMYOBKEY & ";ACCESS_TYPE=READ_WRITE;HOST_EXE_PATH=" & strMYOBLocation & ";DRIVER_COMPLETION=DRIVER_PROMPT;SQL_LOGIN_TIMEOUT=30;SUPPRESS_WARNINGS=false; NETWORK_PROTOCOL=TCPIP;"
        Else
            strConn = "Driver=" & strProvider & ";Database=" & strDBLocation & ";TYPE=MYOB;UID=" & strMYOBUser & ";PWD=" & strMYOBPassword & ";KEY=" & strMYOBKEY & ";ACCESS_TYPE=READ;DRIVER_COMPLETION=DRIVER_PROMPT;SQL_LOGIN_TIMEOUT=30; NETWORK_PROTOCOL=TCPIP;"
        End If

        Try
            m_objOdbcConn.ConnectionString = strConn
            m_objOdbcConn.Open()
            ' On success strError holds this status text rather than staying empty.
            strError = "No Error with Connect"
            Return True
        Catch ex As OdbcException
            strError = GetADONETError(ex)
            Return False
        Catch ex As Exception
            strError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Closing an already-closed OdbcConnection does nothing, so calling this after a failed open
    ''' raises no error.
    ''' </summary>
    Private Function DisconnectMYOB(ByRef strError As String) As Boolean
        Try
            m_objOdbcConn.Close()
            strError = "No Error with Disconnect"
            Return True
        Catch ex As OdbcException
            strError = GetADONETError(ex)
            Return False
        Catch ex As Exception
            strError = ex.Message
            Return False
        End Try
    End Function

    Private Function GetADONETError(ByVal ex As OdbcException) As String
        Dim strErrAdditional As String = ""
        Dim lngErrCode As Long = 0
        Dim strMessage As String
        Dim err As OdbcError
        Dim dataAdapter As OdbcDataAdapter
        Dim dataset As DataSet

        If ex.Errors.Count = 0 Then
            Return strErrAdditional
        End If

        ' If no message ends with "Transaction rollback", the last error's message is kept and
        ' lngErrCode stays 0, which leads to the final branch.
        For Each err In ex.Errors()
            strErrAdditional = err.Message
            If strErrAdditional.EndsWith("Transaction rollback") Then
                lngErrCode = err.NativeError
                Exit For
            End If
        Next

        'first retrieve the error from the ImportErrors
        'If it is a 10000 number then subtract 10000 and that is the error, otherwise it's a warning

        If lngErrCode >= 10000 And lngErrCode < 20000 Then
            ' Native codes from 10000 to 19999 are errors. For 10023 the text starts "Error: 10023
            ' " and ImportErrorID 23 is looked up.
            strErrAdditional = "Error: " + lngErrCode.ToString + " "
            lngErrCode = lngErrCode - 10000
            strMessage = "Select Description from ImportErrors where ImportErrorID = " + lngErrCode.ToString
        ElseIf lngErrCode >= 1 And lngErrCode < 10000 Then
            ' Codes from 1 to 9999 are warnings looked up by the code unchanged, so 42 gives
            ' "Warning: 42 " and ImportWarningID 42.
            strMessage = "Select Description from ImportWarnings where ImportWarningID = " + lngErrCode.ToString
            strErrAdditional = "Warning: " + lngErrCode.ToString + " "
        ElseIf lngErrCode >= 20000 Then
            strMessage = "Select Description from InternalODBCErrors where NativeErrorNumber = " + lngErrCode.ToString
            strErrAdditional = lngErrCode.ToString + " "
        Else
            ' With code 0 or a negative code, the first error's message is returned and no lookup
            ' is run.
            For Each err In ex.Errors()
                strErrAdditional = err.Message
                Exit For
            Next
            Return strErrAdditional
        End If

        ' The lookup runs on the shared connection. If that connection is closed, Fill opens it
        ' itself and closes it again afterwards.
        dataAdapter = New OdbcDataAdapter(strMessage, m_objOdbcConn)
        dataset = New DataSet()
        dataAdapter.Fill(dataset, "ImportWarnings")

        ' Each description is appended straight after the prefix with no separator. If no row
        ' matches, only the prefix is returned.
        For Each dRow As DataRow In dataset.Tables("ImportWarnings").Rows
            strErrAdditional = strErrAdditional & dRow("Description")
        Next

        Return strErrAdditional
    End Function

End Class
