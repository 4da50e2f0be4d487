Imports System.Collections.Specialized
Imports System.Text.RegularExpressions

Public Class ClusteredGraph
	Public root As Object
	Public nodes As New Dictionary(Of String, Object)
	Private ranks As New Dictionary(Of String, Integer)
	Public edges As New NameValueCollection
	Public clusters As New Dictionary(Of String, String(,))
	
	Public Sub New(ByVal rootId As String, ByVal rootValue As Object)
		root = rootValue
		nodes.Add(rootId, rootValue)
	End Sub
	
	Friend Sub AddCluster(ByVal id As String)
		Dim res = Regex.Match(id,"R(\d+)C(\d+):R(\d+)C(\d+)").groups
		Dim cluster(CInt(res(3).Value) - CInt(res(1).Value), CInt(res(4).Value) - CInt(res(2).Value)) As String
		
		For r As Integer = 0 To CInt(res(3).Value) - CInt(res(1).Value) 
			For c As Integer = 0 To CInt(res(4).Value) - CInt(res(2).Value)
				cluster(r,c) = "R" & (CInt(res(1).Value) + r).ToString() & "C" &  (CInt(res(2).Value) + c).ToString
			Next
		Next

		clusters.Add(id,cluster)
		
		res = nothing
	End Sub

	''' <summary>
	''' rank returns the depth of the node (not the true depth in L3-sense, 
	''' rather return the maximum steps needed to reach this node)
	''' for sorting a graph topologically return should be sorted reversed
	''' </summary>
	''' <param name="id">The id of the node whose depth should be calculated</param>
	''' <returns>A positive integer </returns>
	Friend Function Rank(ByVal id As String) As Integer
		If ranks.ContainsKey(id) Then
			Return ranks(id)
		End If
		
		Dim parentNodes = edges.GetValues(id)
		If IsNothing(parentNodes) Then
			Return 0
		End If
		
		Dim maxrank = 0
		For Each key As String In parentNodes
			maxrank = Math.Max(Rank(key),maxrank)
		Next
		maxrank = maxrank + 1
		
		ranks.Add(id,maxrank)
		
		Return maxrank
	End Function

End Class
