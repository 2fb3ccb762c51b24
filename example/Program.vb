''' <summary>
''' Runs a report through DORDEVEL as a caller does:
''' Example.exe [--single] report output server database [name=value ...]
''' </summary>
Module Program

    ''' <summary>
    ''' Remove drops only the first "--single" and returns whether it found one, so the flag may
    ''' stand anywhere and the other arguments close up behind it.
    ''' </summary>
    Function Main(ByVal sArgs() As String) As Integer

        Dim oArgs As New List(Of String)(sArgs)
        Dim bSingle As Boolean = oArgs.Remove("--single")
        Dim oReport As New DORDEVEL.DORDEVEL
        Dim nCode As Integer

        ' The count is taken after the flag is removed: report, output, server and database are
        ' required, and anything after them is read as name=value pairs.
        If oArgs.Count < 4 Then
            Console.WriteLine("Usage: Example.exe [--single] report output server database [name=value ...]")
            Return 1
        End If

        ' Reset before any setter; the tests show AddParameter answering 2 until Clearout has been
        ' called.
        oReport.Clearout()
        Check("SetReportFile", oReport.SetReportFile(oArgs(0)))
        Check("SetOutputFile", oReport.SetOutputFile(oArgs(1)))
        oReport.SetDatabase(oArgs(2), oArgs(3))
        For Each sPair As String In oArgs.Skip(4)
            ' Splits at the first "=", so "Note=a=b" gives the name "Note" and the value "a=b".
            Dim nAt As Integer = sPair.IndexOf("="c)
            Check("AddParameter " & sPair, oReport.AddParameter(sPair.Substring(0, nAt), sPair.Substring(nAt + 1)))
        Next

        If bSingle Then
            nCode = Check("RunReport", oReport.RunReport())
        Else
            ' In the two-step path RunOpenReport runs only when OpenReport gave 0, so nCode holds
            ' the code of whichever call failed first.
            nCode = Check("OpenReport", oReport.OpenReport())
            If nCode = 0 Then nCode = Check("RunOpenReport", oReport.RunOpenReport())
            ' 20 is the code the tests expect from OpenReport when parameters without values
            ' remain; both lists below count from 1, items first and then each item's defaults.
            If nCode = 20 Then
                For nItem As Integer = 1 To oReport.NumberOfMissingParameters()
                    Console.WriteLine("Missing {0}: prompt ""{1}"", type {2}, can type {3}", _
                                      oReport.MissingParameterName(nItem), oReport.MissingParameterPrompt(nItem), _
                                      oReport.MissingParameterType(nItem), oReport.MissingParameterCanType(nItem))
                    For nDefault As Integer = 1 To oReport.MissingParameterDefaultValuesCount(nItem)
                        Console.WriteLine("  default {0}: {1}", oReport.MissingParameterDefaultValue(nItem, nDefault), _
                                          oReport.MissingParameterDefaultValueDescription(nItem, nDefault))
                    Next
                Next
            End If
        End If

        Console.WriteLine("Result: " & nCode)
        If oReport.RunError() <> "" Then Console.WriteLine("RunError: " & oReport.RunError())
        ' The report's code becomes the process exit code, and 1 also stands for bad usage.
        Return nCode

    End Function

    ' Prints a non-zero return code with the call that gave it.
    Private Function Check(ByVal sCall As String, ByVal nCode As Integer) As Integer
        ' Returns the code unchanged so a call can be wrapped inline and its result kept.
        If nCode <> 0 Then Console.WriteLine(sCall & " returned " & nCode)
        Return nCode
    End Function

End Module
