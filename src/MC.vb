Imports System.Reflection
Imports System.CodeDom.Compiler
Imports System.Text.RegularExpressions
Imports Excel = Microsoft.Office.Interop.Excel

Public Class MC

    Friend Class MCException
        Inherits Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class

    ''' <summary>
    ''' Performs Monte-Carlo simulations using compiled code
    ''' </summary>
    ''' <param name="simCell">Cell to be simulated. Must have a formula</param>
    ''' <param name="numSimulations">Number of simulations to perform</param>
    ''' <returns>The computed mean of the simulation. </returns>
    Public Shared Function FastMC(ByVal simCell As Microsoft.Office.Interop.Excel.Range, ByVal numSimulations As Integer)
        'retrieve the parent Application from the cell
        Dim xlApp As Excel.Application = simCell.Application

        If simCell.Count > 1 Then
            Throw New MCException("Error: only one simulation cell allowed")
        End If

        If Not simCell.HasFormula Then
            Throw New MCException("Simulation cell has no formula")
        End If

        'Relative addresses of all cells that have to be evaluated during each run
        Dim cels As String = ""

        'Points to the evaluator class put together from the 'EvaluatorSkin' prototype and
        'simCell's formula
        Dim evaluatorClass As System.Type

        'These hold the parts of the split formula
        Dim path() As String

        'Expression actually evaluated by the generated class
        Dim entry As String

        'input and output of the formula
        Dim inputCell As String, outputCell As String

        'this holds the current address
        Dim address As String

        'stores the (converted) formula and the compiled formula in string form
        Dim convertedFormula As String

        'R1C1 address pattern
        Dim pat As New System.Text.RegularExpressions.Regex("R(\d+)C(\d+)(?:(?:_|:)R(\d+)C(\d+))?")

        outputCell = xlApp.ConvertFormula(simCell.Formula, Excel.XlReferenceStyle.xlA1, Excel.XlReferenceStyle.xlR1C1, 1)

        'create the clustered graph
        Dim clusterGraph = New ClusteredGraph("result", outputCell)

        'add input cells and range to the clusterGraph
        For Each m As System.Text.RegularExpressions.Match In pat.Matches(outputCell)
            If m.Groups(4).Value = "" Then
                address = m.Value

                If clusterGraph.edges.GetValues("result") Is Nothing OrElse Not clusterGraph.edges.GetValues("result").Contains(address) Then
                    clusterGraph.edges.Add("result", address)
                End If
            Else
                Dim cl1 As Integer = CInt(m.Groups(1).Value)
                Dim cc1 As Integer = CInt(m.Groups(2).Value)
                Dim cl2 As Integer = CInt(m.Groups(3).Value)
                Dim cc2 As Integer = CInt(m.Groups(4).Value)

                For r As Integer = cl1 To cl2
                    For c As Integer = cc1 To cc2
                        address = "R" & r.ToString & "C" & c.ToString
                        If clusterGraph.edges.GetValues("result") Is Nothing OrElse Not clusterGraph.edges.GetValues("result").Contains(address) Then
                            clusterGraph.edges.Add("result", address)
                        End If
                    Next
                Next

                If Not clusterGraph.clusters.ContainsKey(m.Value) Then
                    clusterGraph.AddCluster(m.Value)
                End If

                cels &= "cells.AddRange(" & Chr(34) & m.Value & Chr(34) & ")" & Chr(13)
            End If
        Next

        'get the precedents of the simulated cell
        Dim precs As Microsoft.Office.Interop.Excel.Range
        Try
            precs = simCell.Precedents
        Catch ex As Exception
            precs = Nothing
        End Try

        'Loop through all precedent cells
        If Not IsNothing(precs) Then
            For Each cel In precs
                'path of current input cell
                inputCell = xlApp.ConvertFormula(cel.address.ToString, Excel.XlReferenceStyle.xlA1, Excel.XlReferenceStyle.xlR1C1)

                If clusterGraph.nodes.ContainsKey(inputCell) Then Continue For

                If cel.hasarray Then
                    Throw New MCException("Array formulas are not supported.")
                End If

                'get the formula
                outputCell = xlApp.ConvertFormula(cel.formula.ToString, Excel.XlReferenceStyle.xlA1, Excel.XlReferenceStyle.xlR1C1, 1)

                'add node to the graph
                clusterGraph.nodes.Add(inputCell, outputCell)

                If Not cel.hasformula Then Continue For

                For Each m As System.Text.RegularExpressions.Match In pat.Matches(outputCell)
                    If m.Groups(4).Value = "" Then
                        address = m.Value

                        If clusterGraph.edges.GetValues(inputCell) Is Nothing OrElse Not clusterGraph.edges.GetValues(inputCell).Contains(address) Then
                            clusterGraph.edges.Add(inputCell, address)
                        End If
                    Else
                        Dim cl1 As Integer = CInt(m.Groups(1).Value)
                        Dim cc1 As Integer = CInt(m.Groups(2).Value)
                        Dim cl2 As Integer = CInt(m.Groups(3).Value)
                        Dim cc2 As Integer = CInt(m.Groups(4).Value)

                        For r As Integer = cl1 To cl2
                            For c As Integer = cc1 To cc2
                                address = "R" & r.ToString & "C" & c.ToString
                                If clusterGraph.edges.GetValues(inputCell) Is Nothing OrElse Not clusterGraph.edges.GetValues(inputCell).Contains(address) Then
                                    clusterGraph.edges.Add(inputCell, address)
                                End If
                            Next
                        Next

                        If Not clusterGraph.clusters.ContainsKey(m.Value) Then
                            clusterGraph.AddCluster(m.Value)
                        End If
                        cels &= "cells.AddRange(" & Chr(34) & m.Value & Chr(34) & ")" & Chr(13)
                    End If
                Next
            Next
        End If

        ' calculate ranks and sort the nodes
        Dim rank(clusterGraph.nodes.Count - 1) As Integer
        Dim nodelist(clusterGraph.nodes.Count - 1) As String
        For i As Integer = 0 To clusterGraph.nodes.Count - 1 Step 1
            nodelist(i) = clusterGraph.nodes.Keys(i)
            rank(i) = clusterGraph.Rank(nodelist(i))
        Next
        Array.Sort(rank, nodelist)

        cels = "cells.Define(" & Chr(34) & Join(nodelist, ",") & Chr(34) & ".Split(" & Chr(34) & "," & Chr(34) & "c))" & Chr(13) & cels

        entry = ""

        'replace all cell addresses with ranges and fix syntax
        For i As Integer = 0 To clusterGraph.nodes.Count - 1 Step 1
            outputCell = clusterGraph.nodes(nodelist(i))

            If outputCell = "" Then
                'an empty cell reads as 0
                outputCell = " = 0"
            ElseIf outputCell(0) = "="c Then
                'this is computationally expensive due to complex regex matching
                path = PrivateUtilities.FullSplit(pat, outputCell)

                For j As Integer = 1 To UBound(path) Step 2
                    If (CStr(path(j)) Like "R*C*:R*C*") Then
                        path(j) = "cells.range(" & Chr(34) & path(j) & Chr(34) & ")"
                    Else
                        path(j) = "cells.cells(" & Array.IndexOf(nodelist, path(j)) & ")"
                    End If
                Next

                outputCell = Join(path, "")
            Else
                outputCell = " = " & outputCell
            End If

            entry &= "cells.cells(" & i & ") " & outputCell & Chr(13)
        Next

        'Translate some formulas (functions) Excel to VBA, translations are in a comma-delimited text resource
        Using xlFuncTrans As New FileIO.TextFieldParser(New IO.StringReader(My.Resources.ExcelToVBA))
            xlFuncTrans.TextFieldType = FileIO.FieldType.Delimited
            xlFuncTrans.Delimiters = New String() {","}
            xlFuncTrans.HasFieldsEnclosedInQuotes = True
            While Not xlFuncTrans.EndOfData
                Dim xlTrans() As String = xlFuncTrans.ReadFields
                entry = Regex.Replace(entry, "(?<!\w)" & xlTrans(0), xlTrans(1))
            End While
        End Using

        'Just translates some worksheetfunctions. Every other call to a worksheetfunction
        'will generate an compiler error, prompting to insert it here as well (or in the
        'ExceltoVBA.txt translations file)
        Dim xlstr() As String = Split(My.Resources.WorksheetFunctions, vbCrLf)
        For z As Integer = 0 To xlstr.Length - 1
            entry = Regex.Replace(entry, "(?<!\w)" & xlstr(z) & "(?!\w)", "xlApp.worksheetfunction." & xlstr(z))
        Next

        'takes the evaluator's prototype and inserts the generated functions
        convertedFormula = My.Resources.EvaluatorSkin

        convertedFormula = convertedFormula.Replace("{FUNCNAME}", "MonteCarlo") _
            .Replace("{FUNCPARAMS}", "") _
            .Replace("{FUNCBODY}", entry) _
            .Replace("{FUNCDECL}", cels)

        ' Try to compile
        Dim compilerString As CodeDomProvider = CodeDomProvider.CreateProvider("VB")

        Dim cp As New CompilerParameters()

        With cp
            .ReferencedAssemblies.Add("System.dll")
            .ReferencedAssemblies.Add("System.Windows.Forms.dll")
            .ReferencedAssemblies.Add([Assembly].GetExecutingAssembly().Location) 'add current assembly(this add-in) as reference
            .GenerateInMemory = True
            .TreatWarningsAsErrors = True
            .IncludeDebugInformation = True
        End With

        Dim results As CompilerResults = compilerString.CompileAssemblyFromSource(cp, convertedFormula)
        'Handle errors
        If results.Errors.Count > 0 Then
            Throw New MCException("Error: compilation failed" & ControlChars.NewLine & "(" & results.Errors(0).ErrorText & ")")
        End If

        evaluatorClass = results.CompiledAssembly.GetType("FastMCEvaluator.Evaluator")
        Dim mcMethod As System.Reflection.MethodInfo = CType(evaluatorClass.GetMethod("MonteCarlo"), System.Reflection.MethodInfo)

        Dim result As Object = 0.0
        Dim lcount = 0
        Dim lsense As Integer = 0

        'compute the number of threads and iterations per thread
        Dim numThreads As Integer = System.Environment.ProcessorCount
        If numThreads > numSimulations Then numThreads = 1

        Dim iterationsPerThread = numSimulations \ numThreads

        'Create new seed for each thread
        Dim seeds(numThreads - 1) As Integer
        Dim seeder As New Random
        For i As Integer = 0 To numThreads - 1
            seeds(i) = seeder.Next
        Next
        seeder = Nothing

        'Compute in parallel
        System.Threading.Tasks.Parallel.For(0, numThreads,
            Sub(cnt As Integer, loopstate As System.Threading.Tasks.ParallelLoopState)
                Try
                    'Simulate
                    Dim tmp = mcMethod.Invoke( _
                        Nothing, 0, Nothing, New Object() {xlApp, iterationsPerThread, seeds(cnt), (cnt = 0)}, _
                        Nothing)
                    If TypeOf (tmp) Is Exception Then
                        Throw CType(tmp, Exception)
                    End If

                    'try to lock access for writing  
                    Dim sw As System.Diagnostics.Stopwatch = System.Diagnostics.Stopwatch.StartNew()
                    Do While System.Threading.Interlocked.CompareExchange(lsense, 1, 0) <> 0
                        If sw.ElapsedMilliseconds > 1000 Then
                            Throw New Exception("Thread result update timed out")
                        End If
                    Loop

                    lcount += iterationsPerThread

                    'use online algorithm to compute average
                    result = (1 - iterationsPerThread / lcount) * result + tmp * (iterationsPerThread / lcount)
                    System.Threading.Interlocked.Exchange(lsense, 0)
                Catch ex As Exception
                    If Not (TypeOf result Is Exception) Then
                        result = ex
                    End If
                    loopstate.Stop()
                End Try
            End Sub)

        'check to see if an exception was thrown
        If TypeOf result Is Exception Then
            Throw New MCException("An error occurred during evaluation", CType(result, Exception))
        End If

        Return result
    End Function

    Public Shared Function ClassicMC(ByVal simCell As Microsoft.Office.Interop.Excel.Range, ByVal numSimulations As Integer)
        Dim result As Double
        Dim xlApp As Object = simCell.Application

        xlApp.screenupdating = False

        For i As Integer = 1 To numSimulations
            simCell.Worksheet.Calculate()
            If IsNumeric(simCell.Value) Then
                result = (1 - 1 / i) * result + CDbl(simCell.Value) / i
            Else
                xlApp.screenupdating = True
                Throw New MCException("Input cell returned non-numeric value")
            End If
        Next

        xlApp.screenupdating = True

        Return result
    End Function
End Class
