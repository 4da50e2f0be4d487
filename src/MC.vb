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

        'Code that declares the cells evaluated during each run and the ranges they read
        Dim declarations As String = ""

        'Points to the evaluator class put together from the 'EvaluatorSkin' prototype and
        'simCell's formula
        Dim evaluatorClass As System.Type

        'These hold the parts of the split formula
        Dim parts() As String

        'Expression actually evaluated by the generated class
        Dim body As String

        'address of the current precedent, and the formula being worked on
        Dim precedentAddress As String, formula As String

        'this holds the current address
        Dim address As String

        'source code of the evaluator, to be compiled
        Dim evaluatorSource As String

        'R1C1 address pattern
        Dim pat As New System.Text.RegularExpressions.Regex("R(\d+)C(\d+)(?:(?:_|:)R(\d+)C(\d+))?")

        formula = xlApp.ConvertFormula(simCell.Formula, Excel.XlReferenceStyle.xlA1, Excel.XlReferenceStyle.xlR1C1, Excel.XlReferenceType.xlAbsolute)

        'create the clustered graph
        Dim clusterGraph = New ClusteredGraph("result", formula)

        'add input cells and range to the clusterGraph
        For Each m As System.Text.RegularExpressions.Match In pat.Matches(formula)
            If m.Groups(4).Value = "" Then
                address = m.Value

                If clusterGraph.edges.GetValues("result") Is Nothing OrElse Not clusterGraph.edges.GetValues("result").Contains(address) Then
                    clusterGraph.edges.Add("result", address)
                End If
            Else
                Dim firstRow As Integer = CInt(m.Groups(1).Value)
                Dim firstColumn As Integer = CInt(m.Groups(2).Value)
                Dim lastRow As Integer = CInt(m.Groups(3).Value)
                Dim lastColumn As Integer = CInt(m.Groups(4).Value)

                For r As Integer = firstRow To lastRow
                    For c As Integer = firstColumn To lastColumn
                        address = "R" & r.ToString & "C" & c.ToString
                        If clusterGraph.edges.GetValues("result") Is Nothing OrElse Not clusterGraph.edges.GetValues("result").Contains(address) Then
                            clusterGraph.edges.Add("result", address)
                        End If
                    Next
                Next

                If Not clusterGraph.clusters.ContainsKey(m.Value) Then
                    clusterGraph.AddCluster(m.Value)
                End If

                declarations &= "cells.AddRange(" & ControlChars.Quote & m.Value & ControlChars.Quote & ")" & ControlChars.Cr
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
                'address of the current precedent
                precedentAddress = xlApp.ConvertFormula(cel.address.ToString, Excel.XlReferenceStyle.xlA1, Excel.XlReferenceStyle.xlR1C1)

                If clusterGraph.nodes.ContainsKey(precedentAddress) Then Continue For

                If cel.hasarray Then
                    Throw New MCException("Array formulas are not supported.")
                End If

                'get the formula
                formula = xlApp.ConvertFormula(cel.formula.ToString, Excel.XlReferenceStyle.xlA1, Excel.XlReferenceStyle.xlR1C1, Excel.XlReferenceType.xlAbsolute)

                'add node to the graph
                clusterGraph.nodes.Add(precedentAddress, formula)

                If Not cel.hasformula Then Continue For

                For Each m As System.Text.RegularExpressions.Match In pat.Matches(formula)
                    If m.Groups(4).Value = "" Then
                        address = m.Value

                        If clusterGraph.edges.GetValues(precedentAddress) Is Nothing OrElse Not clusterGraph.edges.GetValues(precedentAddress).Contains(address) Then
                            clusterGraph.edges.Add(precedentAddress, address)
                        End If
                    Else
                        Dim firstRow As Integer = CInt(m.Groups(1).Value)
                        Dim firstColumn As Integer = CInt(m.Groups(2).Value)
                        Dim lastRow As Integer = CInt(m.Groups(3).Value)
                        Dim lastColumn As Integer = CInt(m.Groups(4).Value)

                        For r As Integer = firstRow To lastRow
                            For c As Integer = firstColumn To lastColumn
                                address = "R" & r.ToString & "C" & c.ToString
                                If clusterGraph.edges.GetValues(precedentAddress) Is Nothing OrElse Not clusterGraph.edges.GetValues(precedentAddress).Contains(address) Then
                                    clusterGraph.edges.Add(precedentAddress, address)
                                End If
                            Next
                        Next

                        If Not clusterGraph.clusters.ContainsKey(m.Value) Then
                            clusterGraph.AddCluster(m.Value)
                        End If
                        declarations &= "cells.AddRange(" & ControlChars.Quote & m.Value & ControlChars.Quote & ")" & ControlChars.Cr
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

        declarations = "cells.Define(" & ControlChars.Quote & Join(nodelist, ",") & ControlChars.Quote & ".Split(" & ControlChars.Quote & "," & ControlChars.Quote & "c))" & ControlChars.Cr & declarations

        body = ""

        'replace all cell addresses with ranges and fix syntax
        For i As Integer = 0 To clusterGraph.nodes.Count - 1 Step 1
            formula = clusterGraph.nodes(nodelist(i))

            If formula = "" Then
                'an empty cell reads as 0
                formula = " = 0"
            ElseIf formula(0) = "="c Then
                'this is computationally expensive due to complex regex matching
                parts = PrivateUtilities.FullSplit(pat, formula)

                For j As Integer = 1 To UBound(parts) Step 2
                    If (parts(j) Like "R*C*:R*C*") Then
                        parts(j) = "cells.range(" & ControlChars.Quote & parts(j) & ControlChars.Quote & ")"
                    Else
                        parts(j) = "cells.cells(" & Array.IndexOf(nodelist, parts(j)) & ")"
                    End If
                Next

                formula = Join(parts, "")
            Else
                formula = " = " & formula
            End If

            body &= "cells.cells(" & i & ") " & formula & ControlChars.Cr
        Next

        'Translate some formulas (functions) Excel to VBA, translations are in a comma-delimited text resource
        Using translations As New FileIO.TextFieldParser(New IO.StringReader(My.Resources.ExcelToVBA))
            translations.TextFieldType = FileIO.FieldType.Delimited
            translations.Delimiters = New String() {","}
            translations.HasFieldsEnclosedInQuotes = True
            While Not translations.EndOfData
                Dim translation() As String = translations.ReadFields
                body = Regex.Replace(body, "(?<!\w)" & translation(0), translation(1))
            End While
        End Using

        'Just translates some worksheetfunctions. Every other call to a worksheetfunction
        'will generate an compiler error, prompting to insert it here as well (or in the
        'ExceltoVBA.txt translations file)
        Dim functionNames() As String = Split(My.Resources.WorksheetFunctions, vbCrLf)
        For i As Integer = 0 To functionNames.Length - 1
            body = Regex.Replace(body, "(?<!\w)" & functionNames(i) & "(?!\w)", "xlApp.worksheetfunction." & functionNames(i))
        Next

        'takes the evaluator's prototype and inserts the generated functions
        evaluatorSource = My.Resources.EvaluatorSkin

        evaluatorSource = evaluatorSource.Replace("{FUNCNAME}", "MonteCarlo") _
            .Replace("{FUNCPARAMS}", "") _
            .Replace("{FUNCBODY}", body) _
            .Replace("{FUNCDECL}", declarations)

        ' Try to compile
        Dim compiler As CodeDomProvider = CodeDomProvider.CreateProvider("VB")

        Dim cp As New CompilerParameters()

        With cp
            .ReferencedAssemblies.Add("System.dll")
            .ReferencedAssemblies.Add("System.Windows.Forms.dll")
            .ReferencedAssemblies.Add([Assembly].GetExecutingAssembly().Location) 'add current assembly(this add-in) as reference
            .GenerateInMemory = True
            .TreatWarningsAsErrors = True
            .IncludeDebugInformation = True
        End With

        Dim results As CompilerResults = compiler.CompileAssemblyFromSource(cp, evaluatorSource)
        'Handle errors
        If results.Errors.Count > 0 Then
            Throw New MCException("Error: compilation failed" & ControlChars.NewLine & "(" & results.Errors(0).ErrorText & ")")
        End If

        evaluatorClass = results.CompiledAssembly.GetType("FastMCEvaluator.Evaluator")
        Dim mcMethod As System.Reflection.MethodInfo = evaluatorClass.GetMethod("MonteCarlo")

        Dim result As Object = 0.0
        Dim iterationsDone = 0
        Dim resultLock As Integer = 0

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
            Sub(threadIndex As Integer, loopstate As System.Threading.Tasks.ParallelLoopState)
                Try
                    'Simulate
                    Dim threadMean = mcMethod.Invoke( _
                        Nothing, 0, Nothing, New Object() {xlApp, iterationsPerThread, seeds(threadIndex), (threadIndex = 0)}, _
                        Nothing)
                    If TypeOf (threadMean) Is Exception Then
                        Throw CType(threadMean, Exception)
                    End If

                    'try to lock access for writing  
                    Dim sw As System.Diagnostics.Stopwatch = System.Diagnostics.Stopwatch.StartNew()
                    Do While System.Threading.Interlocked.CompareExchange(resultLock, 1, 0) <> 0
                        If sw.ElapsedMilliseconds > 1000 Then
                            Throw New Exception("Thread result update timed out")
                        End If
                    Loop

                    iterationsDone += iterationsPerThread

                    'use online algorithm to compute average
                    result = (1 - iterationsPerThread / iterationsDone) * result + threadMean * (iterationsPerThread / iterationsDone)
                    System.Threading.Interlocked.Exchange(resultLock, 0)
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
