' Stand-in for the report engine runtime, which is Windows-only and served by no registry. It
' holds only the members that DORDEVEL calls. Load reads a report definition in a plain text
' form of its own (see the README), and ExportToDisk writes plain text: nothing is rendered.

Namespace CrystalDecisions.CrystalReports.Engine

    Public Class ReportDocument

        Public ReadOnly Property Database As New Database
        Public ReadOnly Property DataDefinition As New DataDefinition
        Public ReadOnly Property DataSourceConnections As New DataSourceConnections

        ''' <summary>
        ''' Reads one item a line, fields separated by "|": "table|name[|server|database]",
        ''' "parameter|name|FieldValueType|prompt|linked|editable" and, after a parameter,
        ''' "default|value[|description]" or a saved "current|value". Blank lines are skipped; any
        ''' other line throws.
        ''' </summary>
        Public Sub Load(ByVal sFile As String)

            Dim oParam As ParameterFieldDefinition = Nothing

            Close()
            For Each sLine As String In File.ReadAllLines(sFile)
                Dim sFields() As String = sLine.Split("|"c)
                If sLine.Trim = "" Then Continue For
                If sFields(0) = "table" AndAlso (sFields.Length = 2 OrElse sFields.Length = 4) Then
                    Dim oTable As New Table
                    oTable.Name = sFields(1)
                    If sFields.Length = 4 Then
                        oTable.Applied.ServerName = sFields(2)
                        oTable.Applied.DatabaseName = sFields(3)
                    End If
                    Database.Tables.Add(oTable)
                ElseIf sFields(0) = "parameter" AndAlso sFields.Length = 6 Then
                    oParam = New ParameterFieldDefinition
                    oParam.Name = sFields(1)
                    oParam.ValueType = [Enum].Parse(GetType(FieldValueType), sFields(2))
                    oParam.PromptText = sFields(3)
                    oParam.IsLinked = Boolean.Parse(sFields(4))
                    oParam.EnableAllowEditingDefaultValue = Boolean.Parse(sFields(5))
                    DataDefinition.ParameterFields.Add(oParam)
                ElseIf sFields(0) = "default" AndAlso oParam IsNot Nothing AndAlso sFields.Length <= 3 Then
                    Dim oDefault As New ParameterDiscreteValue
                    oDefault.Value = sFields(1)
                    If sFields.Length = 3 Then oDefault.Description = sFields(2)
                    oParam.DefaultValues.Add(oDefault)
                ElseIf sFields(0) = "current" AndAlso oParam IsNot Nothing AndAlso sFields.Length = 2 Then
                    oParam.CurrentValues.Add(New ParameterDiscreteValue With {.Value = sFields(1)})
                Else
                    Throw New FormatException("Not a report definition line: " & sLine)
                End If
            Next
            If Database.Tables.Count > 0 Then DataSourceConnections.Add(New DataSourceConnection(Me))

        End Sub

        ''' <summary>
        ''' This stub only empties the tables, parameters and connections so the object can be
        ''' loaded again; the real Close releases the loaded report.
        ''' </summary>
        Public Sub Close()

            Database.Tables.Clear()
            DataDefinition.ParameterFields.Clear()
            DataSourceConnections.Clear()

        End Sub

        Public Sub SetDatabaseLogon(ByVal sUser As String, ByVal sPassword As String)

            For Each oTable As Table In Database.Tables
                oTable.Applied.UserID = sUser
                oTable.Applied.Password = sPassword
            Next

        End Sub

        Public Sub SetDatabaseLogon(ByVal sUser As String, ByVal sPassword As String, _
                                    ByVal sServer As String, ByVal sDatabase As String)

            SetDatabaseLogon(sUser, sPassword)
            For Each oTable As Table In Database.Tables
                oTable.Applied.ServerName = sServer
                oTable.Applied.DatabaseName = sDatabase
            Next

        End Sub

        ''' <summary>
        ''' Refuses, as the engine does, when a parameter that is not linked has no current value.
        ''' </summary>
        Public Sub ExportToDisk(ByVal nFormat As ExportFormatType, ByVal sFile As String)

            Dim oText As New System.Text.StringBuilder

            oText.AppendLine("format: " & nFormat.ToString)
            For Each oTable As Table In Database.Tables
                oText.AppendLine("table " & oTable.Name & ": server=" & oTable.Applied.ServerName & _
                                 " database=" & oTable.Applied.DatabaseName & " user=" & oTable.Applied.UserID)
            Next
            For Each oParam As ParameterFieldDefinition In DataDefinition.ParameterFields
                If Not oParam.IsLinked AndAlso oParam.CurrentValues.Count = 0 Then
                    Throw New InvalidOperationException("Missing parameter values: " & oParam.Name)
                End If
                Dim sValues As New List(Of String)
                For Each oValue As ParameterDiscreteValue In oParam.CurrentValues
                    sValues.Add(oValue.Value.ToString)
                Next
                oText.AppendLine("parameter " & oParam.Name & ": " & String.Join(", ", sValues))
            Next
            File.WriteAllText(sFile, oText.ToString)

        End Sub

    End Class

    Public Class Database
        Public ReadOnly Property Tables As New List(Of Table)
    End Class

    Public Class Table

        Public Property Name As String
        Public ReadOnly Property LogOnInfo As New TableLogOnInfo
        ' What the table is logged on with: the saved server and database, then what is applied.
        Friend Applied As New ConnectionInfo

        Public Sub ApplyLogOnInfo(ByVal oLogOnInfo As TableLogOnInfo)

            Dim oGiven As ConnectionInfo = oLogOnInfo.ConnectionInfo

            Applied = New ConnectionInfo
            Applied.ServerName = oGiven.ServerName
            Applied.DatabaseName = oGiven.DatabaseName
            Applied.UserID = oGiven.UserID
            Applied.Password = oGiven.Password

        End Sub

        ''' <summary>
        ''' This stub only checks that a server and a database name are set; the real
        ''' TestConnectivity tries to log on to the database, so a wrong server or password passes
        ''' here.
        ''' </summary>
        Public Function TestConnectivity() As Boolean
            Return Applied.ServerName <> "" AndAlso Applied.DatabaseName <> ""
        End Function

    End Class

    Public Class DataDefinition
        Public ReadOnly Property ParameterFields As New ParameterFieldDefinitions
    End Class

    Public Class ParameterFieldDefinitions
        Inherits List(Of ParameterFieldDefinition)
    End Class

    Public Class ParameterFieldDefinition

        Public Property Name As String
        Public Property PromptText As String
        Public Property ValueType As FieldValueType
        Public Property IsLinked As Boolean
        Public Property EnableAllowEditingDefaultValue As Boolean
        Public ReadOnly Property DefaultValues As New ParameterValues
        Public Property CurrentValues As New ParameterValues

        Public Sub ApplyCurrentValues(ByVal oValues As ParameterValues)
            CurrentValues = oValues
        End Sub

    End Class

    ' The report's one data source: what is set on it is set on every table of the report.
    Friend Class DataSourceConnection
        Implements CrystalDecisions.Shared.IConnectionInfo

        Private ReadOnly mReport As ReportDocument

        Public Sub New(ByVal oReport As ReportDocument)
            mReport = oReport
        End Sub

        Public Sub SetConnection(ByVal sServer As String, ByVal sDatabase As String, ByVal sUser As String, _
                                 ByVal sPassword As String) Implements IConnectionInfo.SetConnection
            mReport.SetDatabaseLogon(sUser, sPassword, sServer, sDatabase)
        End Sub

        Public Sub SetLogon(ByVal sUser As String, ByVal sPassword As String) Implements IConnectionInfo.SetLogon
            mReport.SetDatabaseLogon(sUser, sPassword)
        End Sub

    End Class

End Namespace

Namespace CrystalDecisions.Shared

    Public Interface IConnectionInfo
        Sub SetConnection(ByVal sServer As String, ByVal sDatabase As String, ByVal sUser As String, ByVal sPassword As String)
        Sub SetLogon(ByVal sUser As String, ByVal sPassword As String)
    End Interface

    Public Class DataSourceConnections
        Inherits List(Of IConnectionInfo)
    End Class

    Public Class ConnectionInfo
        Public Property ServerName As String
        Public Property DatabaseName As String
        Public Property UserID As String
        Public Property Password As String
    End Class

    Public Class TableLogOnInfo
        Public Property ConnectionInfo As New ConnectionInfo
    End Class

    Public Class ParameterValues
        Inherits List(Of ParameterValue)
    End Class

    Public MustInherit Class ParameterValue
    End Class

    Public Class ParameterDiscreteValue
        Inherits ParameterValue
        Public Property Value As Object
        Public Property Description As String
    End Class

    Public Enum FieldValueType
        BooleanField
        CurrencyField
        DateField
        DateTimeField
        Int8sField
        Int8uField
        Int16sField
        Int16uField
        Int32sField
        Int32uField
        NumberField
        StringField
        TimeField
    End Enum

    Public Enum ExportFormatType
        PortableDocFormat
        Excel
        WordForWindows
        RichText
        HTML40
    End Enum

End Namespace
