' Fills a report file's parameters from name/value pairs through the Crystal Reports engine and
' exports it to a file whose extension picks the format. Callers set up state first: Clearout
' creates the parameter collections, then SetReportFile, SetOutputFile, SetDatabase and
' AddParameter store the inputs. RunReport loads, fills and exports in one call. Alternatively,
' OpenReport loads and fills the report and keeps the document, and RunOpenReport then exports and
' closes it. When OpenReport finds parameters with no value it returns 20 and leaves their details
' in parallel 1-based collections, which the MissingParameter functions read, and every step
' reports by integer code with 0 meaning success.
Imports System.IO
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Public Class DORDEVEL

    Private mReportFile As String
    Private mOutputFile As String
    Private mOutputType As String
    ''' <summary>
    ''' Both collections are keyed by parameter name. mColParameters holds the name itself and
    ''' serves the duplicate check, while mColValues holds the raw string value that OpenReport and
    ''' RunReport convert. Both stay Nothing until Clearout runs.
    ''' </summary>
    Private mColParameters As Collection
    Private mColValues As Collection
    ''' <summary>
    ''' OpenReport fills these five parallel collections together for each parameter with no
    ''' supplied value, so index n in each describes the same parameter. They are Nothing until the
    ''' first OpenReport call, and the accessors below absorb that by catching the failure.
    ''' </summary>
    Private mcolMissingParameters As Collection
    Private mcolMissingParameterTypes As Collection
    Private mcolMissingParameterPrompts As Collection
    Private mcolMissingParameterCanType As Collection
    Private mcolMissingParameterDefaultValues As Collection
    ''' <summary>
    ''' A successful OpenReport keeps its document here for RunOpenReport. Both RunOpenReport and
    ''' the next OpenReport close it and set it back to Nothing.
    ''' </summary>
    Private mOpenReport As ReportDocument
    ''' <summary>
    ''' The server and database set by SetDatabase are read only by OpenReport; RunReport does not
    ''' use them.
    ''' </summary>
    Private msDBServer As String
    Private msDatabase As String
    ''' <summary>
    ''' Only OpenReport (when creating or loading the document fails) and RunOpenReport (when export
    ''' fails) write this field. Nothing ever clears it, so it can still hold text from an earlier
    ''' run.
    ''' </summary>
    Private msRunError As String

    Public Function RunError() As String

        ' An unset message comes back as an empty string rather than Nothing, and surrounding
        ' spaces are trimmed.
        If String.IsNullOrEmpty(msRunError) Then msRunError = ""
        Return Trim(msRunError)

    End Function

    Public Sub SetDatabase(ByVal sServer As String, ByVal sDatabase As String)

        msDBServer = sServer
        msDatabase = sDatabase
    End Sub

    Public Function MissingParameterPrompt(ByVal nItem As Integer) As String

        ' The index is 1-based, matching the VB Collection. Zero or a negative index gives an
        ' empty string. So does an index past the count, or a call before any OpenReport, where
        ' the collection is still Nothing and the failing Count access is caught.
        If nItem < 1 Then Return ""

        Try
            If mcolMissingParameterPrompts.Count < nItem Then Return ""
            Return mcolMissingParameterPrompts.Item(nItem).ToString
        Catch ex As Exception
        End Try

        Return ""

    End Function

    Public Function MissingParameterCanType(ByVal nItem As Integer) As Boolean

        ' Unlike the other accessors, a bad index or missing data reports True here, so the
        ' fallback is to allow typed input.
        If nItem < 1 Then Return True

        Try
            If mcolMissingParameterCanType.Count < nItem Then Return True
            Return CBool(mcolMissingParameterCanType.Item(nItem))
        Catch ex As Exception
            Return True
        End Try

    End Function

    Public Function MissingParameterName(ByVal nItem As Integer) As String

        If nItem < 1 Then Return ""

        Try
            If mcolMissingParameters.Count < nItem Then Return ""
            Return mcolMissingParameters.Item(nItem).ToString
        Catch ex As Exception
        End Try

        Return ""

    End Function

    Public Function MissingParameterType(ByVal nItem As Integer) As String

        Dim nType As Object

        If nItem < 1 Then Return ""

        Try
            ' Bounds are checked against the names collection. The types collection is filled in
            ' the same step of OpenReport, so its count is the same.
            If mcolMissingParameters.Count < nItem Then Return ""
            nType = mcolMissingParameterTypes.Item(nItem)
            ' Maps the engine's FieldValueType to a short label. All six integer widths collapse
            ' to Integer, and any other type falls out of the Select and returns an empty string.
            Select Case nType
                Case FieldValueType.BooleanField
                    Return "Boolean"
                Case FieldValueType.CurrencyField
                    Return "Currency"
                Case FieldValueType.DateField
                    Return "Date"
                Case FieldValueType.DateTimeField
                    Return "DateTime"
                Case FieldValueType.Int16sField, _
                     FieldValueType.Int16uField, FieldValueType.Int32sField, _
                     FieldValueType.Int32uField, FieldValueType.Int8sField, _
                     FieldValueType.Int8uField
                    Return "Integer"
                Case FieldValueType.NumberField
                    Return "Number"
                Case FieldValueType.StringField
                    Return "String"
                Case FieldValueType.TimeField
                    Return "Time"

            End Select
        Catch ex As Exception
            Return ""
        End Try

        Return ""

    End Function

    Public Function MissingParameterDefaultValuesCount(ByVal nItem As Integer) As Integer

        Dim oDefaults As ParameterValues

        If nItem < 1 Then Return 0

        Try
            If mcolMissingParameters.Count < nItem Then Return 0
            ' Each entry is the DefaultValues collection that OpenReport captured for that
            ' parameter. If it is Nothing, the Count access throws and 0 is returned.
            oDefaults = mcolMissingParameterDefaultValues.Item(nItem)
            Return oDefaults.Count
        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' nItem selects the missing parameter (1-based), and nDefaultValue selects a default within
    ''' it, also 1-based from the caller's side.
    ''' </summary>
    Public Function MissingParameterDefaultValue(ByVal nItem As Integer, _
                                                 ByVal nDefaultValue As Integer) As String

        Dim oDefaults As ParameterValues = Nothing
        Dim oDefault As ParameterDiscreteValue

        If nItem < 1 Then Return ""
        Try
            If mcolMissingParameters.Count < nItem Then Return ""
            oDefaults = mcolMissingParameterDefaultValues.Item(nItem)
        Catch ex As Exception
            Return ""
        End Try

        If oDefaults Is Nothing Then Return ""
        ' A default number of zero or less gives an empty string before any lookup.
        If nDefaultValue < 1 Then Return ""

        Try
            ' ParameterValues is 0-based, so the caller's number is shifted down: nDefaultValue 1
            ' reads Item(0). An index past the end throws and gives an empty string. So does an
            ' item that is not a discrete value, because the assignment to ParameterDiscreteValue
            ' fails.
            oDefault = oDefaults.Item(nDefaultValue - 1)
            Return oDefault.Value.ToString
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Uses the same lookup as MissingParameterDefaultValue but returns the default's description
    ''' text instead of its value.
    ''' </summary>
    Public Function MissingParameterDefaultValueDescription _
         (ByVal nItem As Integer, _
          ByVal nDefaultValue As Integer) As String

        Dim oDefaults As ParameterValues = Nothing
        Dim oDefault As ParameterDiscreteValue

        If nItem < 1 Then Return ""
        Try
            If mcolMissingParameters.Count < nItem Then Return ""
            oDefaults = mcolMissingParameterDefaultValues.Item(nItem)
        Catch ex As Exception
            Return ""
        End Try

        If oDefaults Is Nothing Then Return ""
        If nDefaultValue < 1 Then Return ""

        Try
            oDefault = oDefaults.Item(nDefaultValue - 1)
            ' If Description is Nothing, ToString throws and the empty string is returned.
            Return oDefault.Description.ToString
        Catch ex As Exception
            Return ""
        End Try

    End Function

    Public Function NumberOfMissingParameters() As Integer

        Try
            ' Before the first OpenReport the collection is Nothing, so this throws and 0 is
            ' returned. Afterwards the count describes only the most recent OpenReport call.
            Return mcolMissingParameters.Count
        Catch ex As Exception
        End Try

        Return 0

    End Function

    Public Function SetReportFile(ByVal sFile As String) As Integer

        Dim bFileFound As Boolean
        Try
            bFileFound = File.Exists(sFile)
        Catch ex As Exception
            bFileFound = False
        End Try
        ' When the file is not found, 1 is returned and the previously set report path is kept.
        If bFileFound = False Then Return 1

        mReportFile = sFile

        Return 0

    End Function

    Public Function SetOutputFile(ByVal sFile As String) As Integer

        Dim bDirectoryFound As Boolean
        Dim sDirectory As String
        Dim sType As String

        Try
            ' The path must use backslash separators. With none, LastIndexOf gives -1,
            ' Substring(0, -1) throws and 1 is returned. For C:\out\sales.PDF the directory is
            ' C:\out.
            sDirectory = sFile.Substring(0, sFile.LastIndexOf("\"))
        Catch ex As Exception
            Return 1
        End Try

        bDirectoryFound = False
        Try
            bDirectoryFound = Directory.Exists(sDirectory)
        Catch ex As Exception
        End Try

        ' A directory that cannot be checked counts as not found and gives 2.
        If Not bDirectoryFound Then Return 2

        Try
            ' The type is kept only with the file, so a 4 leaves both as they were. With no dot
            ' the whole path is taken as the extension, and it then fails the check.
            sType = sFile.Substring(sFile.LastIndexOf(".") + 1).ToLower
        Catch ex As Exception
            Return 3
        End Try

        ' For C:\out\sales.PDF the lowered extension pdf is accepted, while any extension outside
        ' the six listed gives 4. The stored type later selects the export format, with htm and
        ' html both giving HTML.
        Select Case sType
            Case "pdf", "xls", "doc", "rtf", "html", "htm"

            Case Else
                Return 4
        End Select

        mOutputFile = sFile
        mOutputType = sType

        Return 0

    End Function

    ''' <summary>
    ''' Returns 0 when stored, 1 if the name is already present, 2 if the name cannot be added and 3
    ''' if the value cannot be added. Collection keys compare without regard to case, so Region and
    ''' REGION count as the same name.
    ''' </summary>
    Public Function AddParameter(ByVal sName As String, ByVal sValue As String) As Integer

        Dim sRetVal As String

        sRetVal = Nothing
        Try
            ' A missing key throws and leaves sRetVal Nothing, which is how an unused name is
            ' detected. If Clearout has not run yet, the collection is Nothing, this throws too,
            ' and the Add below then fails with 2.
            sRetVal = CStr(mColParameters(sName))
        Catch ex As Exception
        End Try
        If sRetVal IsNot Nothing Then Return 1

        Try
            mColParameters.Add(sName, sName)
        Catch ex As Exception
            Return 2
        End Try

        Try
            mColValues.Add(sValue, sName)
        Catch ex As Exception
            ' The name entry is removed so both collections keep the same keys. Without this, a
            ' retry with that name would be rejected as a duplicate with 1.
            mColParameters.Remove(sName)
            Return 3
        End Try

        Return 0

    End Function

    ''' <summary>
    ''' Loads the report, logs on its tables and fills its parameters, keeping the document for
    ''' RunOpenReport only when it returns 0. Codes: 1 to 3 mean inputs are unset, 4 and 5 mean
    ''' creating or loading the document failed, 6 means the logon block failed, 7 to 19 mean
    ''' filling a parameter failed, and 20 means at least one parameter had no value.
    ''' </summary>
    Public Function OpenReport() As Integer
        'Used to clear out list of missing parameters
        'Run report

        Dim bSuccess As Boolean
        Dim oReportDoc As ReportDocument
        Dim oParams As ParameterFieldDefinitions
        Dim oParam As ParameterFieldDefinition
        Dim oCurVals As ParameterValues
        Dim oCurValsItem As ParameterDiscreteValue
        Dim sValue As String
        Dim sParamName As String
        Dim sPromptText As String

        ' The missing-parameter lists are rebuilt at the start of every call, so after any return,
        ' even an early one, they describe only this call.
        mcolMissingParameters = New Collection
        mcolMissingParameterTypes = New Collection
        mcolMissingParameterPrompts = New Collection
        mcolMissingParameterCanType = New Collection
        mcolMissingParameterDefaultValues = New Collection

        ' Any document kept by an earlier OpenReport and never exported is closed first. A failing
        ' call therefore leaves mOpenReport Nothing, and RunOpenReport then returns 1.
        If mOpenReport IsNot Nothing Then
            Try
                mOpenReport.Close()
            Catch ex As Exception
            End Try
            mOpenReport = Nothing
        End If

        ' A String field never set is Nothing, and in VB Nothing = "" is True, so unset and
        ' cleared inputs both take these returns.
        If mReportFile = "" Then Return 1
        If mOutputFile = "" Then Return 2
        If mOutputType = "" Then Return 3

        bSuccess = True
        Try
            ' When creating or loading the document fails, the full exception text goes into
            ' msRunError for RunError.
            oReportDoc = New ReportDocument
        Catch ex As Exception
            msRunError = ex.ToString & " - " & ex.Message
            Return 4
        End Try

        Try
            oReportDoc.Load(mReportFile)
        Catch ex As Exception
            msRunError = ex.ToString & " - " & ex.Message
            bSuccess = False
        End Try

        If bSuccess = False Then
            Try
                oReportDoc.Close()
            Catch ex As Exception
            End Try
            oReportDoc = Nothing
            Return 5
        End If

        oParams = Nothing
        Try
            ' Logon failures here are ignored. The per-connection and per-table steps below set
            ' the logon again, and TestConnectivity decides whether the fallback server is needed.
            oReportDoc.SetDatabaseLogon("YOUR_DB_USER", "YOUR_DB_PASSWORD", msDBServer, msDatabase)
        Catch ex As Exception
        End Try

        Try

            Dim sc As DataSourceConnections = oReportDoc.DataSourceConnections
            ' Each data source connection gets the server and database from SetDatabase plus the
            ' fixed user and password.
            For Each conn As IConnectionInfo In sc
                conn.SetConnection(msDBServer, msDatabase, "YOUR_DB_USER", "YOUR_DB_PASSWORD")
            Next

            Dim con As New ConnectionInfo

            con.ServerName = msDBServer
            con.DatabaseName = msDatabase
            con.UserID = "YOUR_DB_USER"
            con.Password = "YOUR_DB_PASSWORD"

            Dim tb As CrystalDecisions.CrystalReports.Engine.Table
            For Each tb In oReportDoc.Database.Tables

                ' con is one shared ConnectionInfo, so the fallback server set below is put back
                ' to the one from SetDatabase before the next table.
                tb.LogOnInfo.ConnectionInfo = con
                ' The table's own LogOnInfo, now holding con, is passed to ApplyLogOnInfo so the
                ' new connection settings are applied to that table.
                tb.ApplyLogOnInfo(tb.LogOnInfo)

                ' When a table still cannot connect, the logon is set again without server or
                ' database, and the table is pointed at the fixed fallback server with the same
                ' database. The result is not tested again.
                If Not tb.TestConnectivity() Then
                    oReportDoc.SetDatabaseLogon("YOUR_DB_USER", "YOUR_DB_PASSWORD")
                    sc = oReportDoc.DataSourceConnections
                    For Each conn As IConnectionInfo In sc
                        conn.SetLogon("YOUR_DB_USER", "YOUR_DB_PASSWORD")
                    Next
                    con.ServerName = "reportserver.example"
                    tb.LogOnInfo.ConnectionInfo = con
                    tb.ApplyLogOnInfo(tb.LogOnInfo)
                    con.ServerName = msDBServer
                End If
            Next
            ' This is reached only if every table step ran without throwing. Any exception in this
            ' block, including one from reading the parameter list, gives 6 without setting
            ' msRunError.
            oParams = oReportDoc.DataDefinition.ParameterFields

        Catch ex As Exception
            bSuccess = False
        End Try

        If bSuccess = False Then
            oParams = Nothing
            Try
                oReportDoc.Close()
            Catch ex As Exception
            End Try
            oReportDoc = Nothing
            Return 6
        End If

        For Each oParam In oParams
            ' Linked parameters are skipped: they are neither filled nor reported missing.
            If oParam.IsLinked = False Then
                Try
                    sParamName = oParam.Name
                    sPromptText = oParam.PromptText
                Catch ex As Exception
                    oParam = Nothing
                    oParams = Nothing
                    oReportDoc.Close()
                    oReportDoc = Nothing
                    Return 7
                End Try

                sValue = Nothing
                Try
                    ' A name never passed to AddParameter makes this lookup throw. The parameter
                    ' is then recorded at the same position in all five missing lists and the loop
                    ' moves on, so one pass collects every missing parameter before 20 is
                    ' returned.
                    sValue = CStr(mColValues(sParamName))
                Catch ex As Exception
                    mcolMissingParameters.Add(sParamName)
                    mcolMissingParameterPrompts.Add(sPromptText)
                    mcolMissingParameterTypes.Add(oParam.ValueType)
                    mcolMissingParameterDefaultValues.Add(oParam.DefaultValues)
                    mcolMissingParameterCanType.Add(oParam.EnableAllowEditingDefaultValue)
                    Continue For
                End Try
                ' The key exists but its stored value converts to Nothing, so the document is
                ' closed and 8 is returned.
                If sValue Is Nothing Then
                    oParam = Nothing
                    oParams = Nothing
                    oReportDoc.Close()
                    oReportDoc = Nothing
                    Return 8
                End If

                Try
                    oCurVals = oParam.CurrentValues
                Catch ex As Exception
                    oParam = Nothing
                    oParams = Nothing
                    oReportDoc.Close()
                    oReportDoc = Nothing
                    Return 9
                End Try

                ' With exactly one current value, that item is overwritten in place. Otherwise the
                ' values are cleared, and a fresh item is added below.
                If oCurVals.Count = 1 Then
                    oCurValsItem = oCurVals.Item(0)
                Else
                    oCurVals.Clear()
                    oCurValsItem = New ParameterDiscreteValue
                End If
                ' The stored string is converted according to the parameter's value type, and each
                ' failure has its own code. Val reads the leading number and gives 0 when there is
                ' none, so Val("12.5kg") is 12.5 and Val("abc") is 0 rather than an error. CInt
                ' then rounds halves to even, so "2.5" becomes 2 and "3.5" becomes 4. CDate parses
                ' by the current culture.
                Select Case oParam.ValueType
                    Case FieldValueType.BooleanField
                        Try
                            oCurValsItem.Value = CBool(sValue)
                        Catch ex As Exception
                            oCurValsItem = Nothing
                            oCurVals = Nothing
                            oParam = Nothing
                            oParams = Nothing
                            oReportDoc.Close()
                            oReportDoc = Nothing
                            Return 10
                        End Try
                    Case FieldValueType.CurrencyField
                        Try
                            oCurValsItem.Value = Val(sValue)
                        Catch ex As Exception
                            oCurValsItem = Nothing
                            oCurVals = Nothing
                            oParam = Nothing
                            oParams = Nothing
                            oReportDoc.Close()
                            oReportDoc = Nothing
                            Return 11
                        End Try
                    Case FieldValueType.DateField
                        Try
                            oCurValsItem.Value = CDate(sValue)
                        Catch ex As Exception
                            oCurValsItem = Nothing
                            oCurVals = Nothing
                            oParam = Nothing
                            oParams = Nothing
                            oReportDoc.Close()
                            oReportDoc = Nothing
                            Return 12
                        End Try
                    Case FieldValueType.DateTimeField
                        Try
                            oCurValsItem.Value = CDate(sValue)
                        Catch ex As Exception
                            oCurValsItem = Nothing
                            oCurVals = Nothing
                            oParam = Nothing
                            oParams = Nothing
                            oReportDoc.Close()
                            oReportDoc = Nothing
                            Return 13
                        End Try
                    Case FieldValueType.Int16sField, _
                        FieldValueType.Int16uField, _
                        FieldValueType.Int32sField, _
                        FieldValueType.Int32uField, _
                        FieldValueType.Int8sField, _
                        FieldValueType.Int8uField
                        Try
                            oCurValsItem.Value = CInt(Val(sValue))
                        Catch ex As Exception
                            oCurValsItem = Nothing
                            oCurVals = Nothing
                            oParam = Nothing
                            oParams = Nothing
                            oReportDoc.Close()
                            oReportDoc = Nothing
                            Return 14
                        End Try
                    Case FieldValueType.NumberField
                        Try
                            oCurValsItem.Value = Val(sValue)
                        Catch ex As Exception
                            oCurValsItem = Nothing
                            oCurVals = Nothing
                            oParam = Nothing
                            oParams = Nothing
                            oReportDoc.Close()
                            oReportDoc = Nothing
                            Return 15
                        End Try
                    Case FieldValueType.StringField
                        Try
                            oCurValsItem.Value = sValue
                        Catch ex As Exception
                            oCurValsItem = Nothing
                            oCurVals = Nothing
                            oParam = Nothing
                            oParams = Nothing
                            oReportDoc.Close()
                            oReportDoc = Nothing
                            Return 16
                        End Try
                    Case FieldValueType.TimeField
                        Try
                            oCurValsItem.Value = CDate(sValue)
                        Catch ex As Exception
                            oCurValsItem = Nothing
                            oCurVals = Nothing
                            oParam = Nothing
                            oParams = Nothing
                            oReportDoc.Close()
                            oReportDoc = Nothing
                            Return 17
                        End Try
                End Select

                ' An item edited in place is already in the list, so only a cleared list gets the
                ' new item. After a clear, a value type not matched above still adds the fresh
                ' item, with no value set.
                Try
                    If oCurVals.Count = 0 Then
                        oCurVals.Add(oCurValsItem)
                    End If
                Catch ex As Exception
                    oCurValsItem = Nothing
                    oCurVals = Nothing
                    oParam = Nothing
                    oParams = Nothing
                    oReportDoc.Close()
                    oReportDoc = Nothing
                    Return 18
                End Try

                Try
                    ' The filled list is written back to the parameter definition, and a failure
                    ' gives 19.
                    oParam.ApplyCurrentValues(oCurVals)
                Catch ex As Exception
                    oCurValsItem = Nothing
                    oCurVals = Nothing
                    oParam = Nothing
                    oParams = Nothing
                    oReportDoc.Close()
                    oReportDoc = Nothing
                    Return 19
                End Try
            End If
        Next

        oCurVals = Nothing
        oCurValsItem = Nothing
        oParams = Nothing
        oParam = Nothing

        ' Parameters that had values were applied, but any missing one stops the run. The document
        ' is closed rather than kept, so values must be added through AddParameter and OpenReport
        ' called again.
        If mcolMissingParameters.Count > 0 Then
            Try
                oReportDoc.Close()
            Catch ex As Exception
            End Try
            oReportDoc = Nothing
            Return 20
        End If

        ' Only this path keeps the document open for RunOpenReport.
        mOpenReport = oReportDoc

        Return 0

    End Function

    ''' <summary>
    ''' Exports the document kept by OpenReport. It returns 1 if no document is open, and 2 with
    ''' msRunError set if the export throws. The document is closed and released on both outcomes,
    ''' so each successful OpenReport allows one export.
    ''' </summary>
    Public Function RunOpenReport() As Integer

        Dim bSuccess As Boolean = False

        If mOpenReport Is Nothing Then
            msRunError = "Report was not opened successfully."
            Return 1
        End If

        Try
            ' The output file and type are read at this point, so a SetOutputFile call between
            ' OpenReport and this call changes the target.
            Select Case mOutputType
                Case "pdf"
                    mOpenReport.ExportToDisk(ExportFormatType.PortableDocFormat, mOutputFile)
                Case "xls"
                    mOpenReport.ExportToDisk(ExportFormatType.Excel, mOutputFile)
                Case "doc"
                    mOpenReport.ExportToDisk(ExportFormatType.WordForWindows, mOutputFile)
                Case "rtf"
                    mOpenReport.ExportToDisk(ExportFormatType.RichText, mOutputFile)
                Case "htm", "html"
                    mOpenReport.ExportToDisk(ExportFormatType.HTML40, mOutputFile)
            End Select
            bSuccess = True
        Catch ex As Exception
            msRunError = ex.Message
        End Try

        If bSuccess = False Then
            Try
                mOpenReport.Close()
            Catch ex As Exception
            End Try
            mOpenReport = Nothing
            Return 2
        End If

        Try
            mOpenReport.Close()
        Catch ex As Exception
        End Try
        mOpenReport = Nothing

        Return 0

    End Function

    ''' <summary>
    ''' Does in one call what OpenReport and RunOpenReport do together. It logs on only the first
    ''' data source connection, ignores SetDatabase and skips parameters with no value instead of
    ''' recording them. Codes 1 to 5 and 8 to 19 match OpenReport; here 6 means reading a name
    ''' failed and 20 means the export failed, and msRunError is never set.
    ''' </summary>
    Public Function RunReport() As Integer
        'Run report

        Dim bSuccess As Boolean
        Dim oReportDoc As ReportDocument
        Dim oParams As ParameterFieldDefinitions
        Dim oParam As ParameterFieldDefinition
        Dim oCurVals As ParameterValues
        Dim oCurValsItem As ParameterDiscreteValue
        Dim sValue As String
        Dim sParamName As String

        If mReportFile = "" Then Return 1
        If mOutputFile = "" Then Return 2
        If mOutputType = "" Then Return 3

        Try
            oReportDoc = New ReportDocument
        Catch ex As Exception
            Return 4
        End Try

        Try
            oReportDoc.Load(mReportFile)
        Catch ex As Exception
            ' Unlike OpenReport, a load failure here does not close the document or record the
            ' message.
            oReportDoc = Nothing
            Return 5
        End Try

        ' Only connection 0 receives the fixed user and password, and this code sets no server or
        ' database for it.
        oReportDoc.DataSourceConnections(0).SetLogon("YOUR_DB_USER", "YOUR_DB_PASSWORD")

        oParams = oReportDoc.DataDefinition.ParameterFields

        For Each oParam In oParams
            If oParam.IsLinked = False Then
                Try
                    sParamName = oParam.Name
                Catch ex As Exception
                    oParam = Nothing
                    oParams = Nothing
                    oReportDoc.Close()
                    oReportDoc = Nothing
                    Return 6
                End Try

                sValue = Nothing
                Try
                    sValue = CStr(mColValues(sParamName))
                Catch ex As Exception
                    ' A parameter with no supplied value is skipped and left as the loaded report
                    ' has it, and nothing is recorded in the missing lists.
                    Continue For
                End Try
                If sValue Is Nothing Then
                    oParam = Nothing
                    oParams = Nothing
                    oReportDoc.Close()
                    oReportDoc = Nothing
                    Return 8
                End If

                Try
                    oCurVals = oParam.CurrentValues
                Catch ex As Exception
                    oParam = Nothing
                    oParams = Nothing
                    oReportDoc.Close()
                    oReportDoc = Nothing
                    Return 9
                End Try

                ' The same choice as in OpenReport: edit the single existing item in place, or
                ' clear the list and build a new item.
                If oCurVals.Count = 1 Then
                    oCurValsItem = oCurVals.Item(0)
                Else
                    oCurVals.Clear()
                    oCurValsItem = New ParameterDiscreteValue
                End If
                Select Case oParam.ValueType
                    Case FieldValueType.BooleanField
                        Try
                            oCurValsItem.Value = CBool(sValue)
                        Catch ex As Exception
                            oCurValsItem = Nothing
                            oCurVals = Nothing
                            oParam = Nothing
                            oParams = Nothing
                            oReportDoc.Close()
                            oReportDoc = Nothing
                            Return 10
                        End Try
                    Case FieldValueType.CurrencyField
                        Try
                            oCurValsItem.Value = Val(sValue)
                        Catch ex As Exception
                            oCurValsItem = Nothing
                            oCurVals = Nothing
                            oParam = Nothing
                            oParams = Nothing
                            oReportDoc.Close()
                            oReportDoc = Nothing
                            Return 11
                        End Try
                    Case FieldValueType.DateField
                        Try
                            oCurValsItem.Value = CDate(sValue)
                        Catch ex As Exception
                            oCurValsItem = Nothing
                            oCurVals = Nothing
                            oParam = Nothing
                            oParams = Nothing
                            oReportDoc.Close()
                            oReportDoc = Nothing
                            Return 12
                        End Try
                    Case FieldValueType.DateTimeField
                        Try
                            oCurValsItem.Value = CDate(sValue)
                        Catch ex As Exception
                            oCurValsItem = Nothing
                            oCurVals = Nothing
                            oParam = Nothing
                            oParams = Nothing
                            oReportDoc.Close()
                            oReportDoc = Nothing
                            Return 13
                        End Try
                    Case FieldValueType.Int16sField, _
                        FieldValueType.Int16uField, _
                        FieldValueType.Int32sField, _
                        FieldValueType.Int32uField, _
                        FieldValueType.Int8sField, _
                        FieldValueType.Int8uField
                        Try
                            oCurValsItem.Value = CInt(Val(sValue))
                        Catch ex As Exception
                            oCurValsItem = Nothing
                            oCurVals = Nothing
                            oParam = Nothing
                            oParams = Nothing
                            oReportDoc.Close()
                            oReportDoc = Nothing
                            Return 14
                        End Try
                    Case FieldValueType.NumberField
                        Try
                            oCurValsItem.Value = Val(sValue)
                        Catch ex As Exception
                            oCurValsItem = Nothing
                            oCurVals = Nothing
                            oParam = Nothing
                            oParams = Nothing
                            oReportDoc.Close()
                            oReportDoc = Nothing
                            Return 15
                        End Try
                    Case FieldValueType.StringField
                        Try
                            oCurValsItem.Value = sValue
                        Catch ex As Exception
                            oCurValsItem = Nothing
                            oCurVals = Nothing
                            oParam = Nothing
                            oParams = Nothing
                            oReportDoc.Close()
                            oReportDoc = Nothing
                            Return 16
                        End Try
                    Case FieldValueType.TimeField
                        Try
                            oCurValsItem.Value = CDate(sValue)
                        Catch ex As Exception
                            oCurValsItem = Nothing
                            oCurVals = Nothing
                            oParam = Nothing
                            oParams = Nothing
                            oReportDoc.Close()
                            oReportDoc = Nothing
                            Return 17
                        End Try
                End Select
                Try
                    If oCurVals.Count = 0 Then
                        oCurVals.Add(oCurValsItem)
                    End If
                Catch ex As Exception
                    oCurValsItem = Nothing
                    oCurVals = Nothing
                    oParam = Nothing
                    oParams = Nothing
                    oReportDoc.Close()
                    oReportDoc = Nothing
                    Return 18
                End Try

                Try
                    oParam.ApplyCurrentValues(oCurVals)
                Catch ex As Exception
                    oCurValsItem = Nothing
                    oCurVals = Nothing
                    oParam = Nothing
                    oParams = Nothing
                    oReportDoc.Close()
                    oReportDoc = Nothing
                    Return 19
                End Try
            End If
        Next

        oCurVals = Nothing
        oCurValsItem = Nothing
        oParams = Nothing
        oParam = Nothing

        bSuccess = False
        ' An export exception is swallowed here and reported only as 20.
        Try
            Select Case mOutputType
                Case "pdf"
                    oReportDoc.ExportToDisk(ExportFormatType.PortableDocFormat, mOutputFile)
                Case "xls"
                    oReportDoc.ExportToDisk(ExportFormatType.Excel, mOutputFile)
                Case "doc"
                    oReportDoc.ExportToDisk(ExportFormatType.WordForWindows, mOutputFile)
                Case "rtf"
                    oReportDoc.ExportToDisk(ExportFormatType.RichText, mOutputFile)
                Case "htm", "html"
                    oReportDoc.ExportToDisk(ExportFormatType.HTML40, mOutputFile)
            End Select
            bSuccess = True
        Catch ex As Exception
        End Try

        If bSuccess = False Then
            Try
                oReportDoc.Close()
            Catch ex As Exception
            End Try
            oReportDoc = Nothing
            Return 20
        End If

        ' The document is closed on success too, so each RunReport call loads the report file
        ' afresh.
        Try
            oReportDoc.Close()
        Catch ex As Exception
        End Try
        oReportDoc = Nothing

        Return 0

    End Function

    ''' <summary>
    ''' Resets the report, output and parameter inputs and creates the two parameter collections
    ''' that AddParameter needs. Database settings, msRunError, the missing lists and any document
    ''' kept by OpenReport are left untouched.
    ''' </summary>
    Public Sub Clearout()

        mOutputFile = ""
        mOutputType = ""
        mReportFile = ""
        mColParameters = New Collection
        mColValues = New Collection

    End Sub

End Class
