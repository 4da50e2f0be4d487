Option Explicit On

Imports Microsoft.Office.Interop.Excel

Imports System.Text.RegularExpressions

''' <summary>
''' All range and array access here is late-bound on Object, so this file relies on Option Strict
''' being off.
''' </summary>
Module PrivateUtilities

	Friend Function GetItem( _
			ByVal properties As CustomProperties, _
			ByVal name As String) _
			As CustomProperty

		' CustomProperties is indexed from 1. The first property whose name matches is returned,
		' and Nothing is returned when none matches.
		For i As Integer = 1 To properties.Count
			If properties(i).Name = name Then
				Return properties(i)
			End If
		Next
		Return Nothing
	End Function

	Friend Function UniqueCells( _
			ByVal rg As Object) As Object

		Dim convertedAddresses As New List(Of String)
		Dim convertedAddress As String

		' Areas of a multi-area selection may overlap. Each cell is kept once, in the order it
		' first appears. Contains is a linear search, so the time grows with the square of the
		' cell count.
		For Each area As Object In rg.areas
			For row As Integer = 0 To area.rows.count - 1
				For column As Integer = 0 To area.columns.count - 1
					' Turns the R1C1 text built here into the address form used both for the
					' duplicate check and for the later Range lookup.
					convertedAddress = rg.application.convertformula( _
							"R" & (area.row + row).ToString & _
							"C" & (area.column + column).ToString, _
							XlReferenceStyle.xlR1C1, XlReferenceStyle.xlA1)
					If Not convertedAddresses.Contains(convertedAddress) Then
						convertedAddresses.Add(convertedAddress)
					End If
				Next
			Next
		Next

		Dim unique1DRange As New List(Of Object)

		For Each address As String In convertedAddresses
			unique1DRange.Add(rg.worksheet.range(address))
		Next

		' The Object returned is a List(Of Object) holding one single-cell Range per address.
		Return unique1DRange
	End Function

	Friend Function UniqueCellAddresses(ByVal rg As Object) As IEnumerable(Of String)
		Dim addresses As New List(Of String)
		Dim address As String

		For Each area As Object In rg.areas
			For row As Integer = 0 To area.rows.count - 1
				For column As Integer = 0 To area.columns.count - 1
					' The row and column are absolute worksheet positions. For example, an area
					' B3:C3 yields "R3C2" and "R3C3", with no sheet name.
					address = "R" & (area.row + row).ToString & _
							"C" & (area.column + column).ToString
					If Not addresses.Contains(address) Then
						addresses.Add(address)
					End If
				Next
			Next
		Next

		Return addresses
	End Function

	' Splits the string <paramref name="input"/> at the points where
	' <paramref name="re"/> matches, returning the array of strings
	' between the regex matches. Compare to Regex.Split(), which returns
	' only the strings between the matches, not the matches themselves.
	' <example>
	' To determine if a string is enclosed in quotes, use FullSplit to split
	' the string into quotes and non-quotes. If there are an even number of
	' quotes, and the first and last elements of the FullSplit array are
	' quotes, then the string is double-quoted.
	' </example>
	Friend Function FullSplit(ByVal re As Regex, ByVal input As String) As String()

		' Each match is wrapped in tabs and the text is then split on tabs, so matches stay in the
		' result in place. Tabs already in the input also become split points. A match at either
		' end gives an empty element there. For example, a quote pattern on a"b gives {"a", """",
		' "b"}.
		input = re.Replace(input, ControlChars.Tab & "$0" & ControlChars.Tab)
		Return input.Split(New Char() {ControlChars.Tab})

	End Function

	' Given an IEnumerable list, returns a 2D array of the specified
	' top and left bounds. 'list' must have at least as many elements as
	' the total cells of the resulting 2D array
	' e.g., ToArray2D(New Integer() {1, 2, 3, 4}, 1, 1) creates a new
	' array equivalent to New Integer(,) {{1, 2}, {3, 4}}
	Friend Function ToArray2D(Of T)( _
			ByVal list As IEnumerable(Of T), _
			ByVal rowBound As Integer, _
			ByVal columnBound As Integer) As T(,)

		Dim count As Integer = list.Count
		' The count must equal (rowBound + 1) * (columnBound + 1) exactly, or this throws. For
		' example, bounds 1 and 1 need 4 elements.
		If count <> (rowBound + 1) * (columnBound + 1) Then
			Throw New InvalidOperationException( _
					"2D array dimensions do not match number of elements")
		End If

		Dim array(rowBound, columnBound) As T
		For i As Integer = 0 To rowBound
			For j As Integer = 0 To columnBound
				' The list is filled in row by row. With columnBound 1, element (1, 0) takes list
				' index 2.
				array(i, j) = list(i * (columnBound + 1) + j)
			Next
		Next

		Return array
	End Function

	' Given a 1D COM object range, returns a generic 1D vector.
	' The "1D" query was a demo of pattern matching. It is less helpful in
	' the 1D case than 2D case - see ComObjectToArray2D for full comment.

	Friend Function ComObjectToArray1D(Of T)(ByVal comObject As Object) As T()

		' For a range input:
		If TypeName(comObject) = "Range" Then
			Dim count As Integer = comObject.count
			Dim array(count - 1) As T
			For i As Integer = 0 To count - 1
				' Range items are indexed from 1, while the result is indexed from 0.
				array(i) = comObject(i + 1).value
			Next
			Return array
		ElseIf TypeName(comObject) Like "*()" Then
			' COM arrays, such as those Excel returns, may start at 1. The result is shifted to
			' start at 0, so bounds 1..3 give a 3-element array with source index 1 at position 0.
			Dim lowerBound As Integer = comObject.getLowerBound(0)
			Dim upperBound As Integer = comObject.getUpperBound(0)
			Dim array(upperBound - lowerBound) As T
			For i As Integer = 0 To upperBound - lowerBound
				array(i) = comObject(i + lowerBound)
			Next
			Return array
		ElseIf TypeName(comObject) Like "*(,)" Then
			Dim firstDimLb As Integer = comObject.getLowerBound(0)
			Dim firstDimUb As Integer = comObject.getUpperBound(0)
			Dim secondDimLb As Integer = comObject.getLowerBound(1)
			Dim secondDimUb As Integer = comObject.getUpperBound(1)
			Dim array(((firstDimUb - firstDimLb + 1) * _
				(secondDimUb - secondDimLb + 1)) - 1) _
				As T
			For i As Integer = 0 To firstDimUb - firstDimLb
				For j As Integer = 0 To secondDimUb - secondDimLb
					' Row-major flattening. In a 2×3 source, position (1, 2) maps to index 1 * 3 +
					' 2 = 5.
					array(i * (secondDimUb - secondDimLb + 1) + j) = _
						comObject(i + firstDimLb, j + secondDimLb)
				Next
			Next
			Return array
		Else
			Return Nothing
		End If

	End Function

    ' Given a COM object Excel range of T elements, return a T(,) corresponding
    ' to the input range.
    ' The example uses the VBA TypeName() method to return the string name
    ' of the object. Once the type of the object has been determined,
    ' the object is processed and the result returned as the specified type.
    Friend Function ComObjectToArray2D(Of T)(ByVal comObject As Object) As T(,)
        If TypeName(comObject) = "Range" Then
            Dim rowCount As Integer = comObject.rows.count
            Dim columnCount As Integer = comObject.columns.count
            Dim array(rowCount - 1, columnCount - 1) As T
            For i As Integer = 0 To rowCount - 1
                For j As Integer = 0 To columnCount - 1
                    array(i, j) = comObject(i + 1, j + 1).value
                Next
            Next
            Return array
        ElseIf TypeName(comObject) Like "*()" Then
            Dim lowerBound As Integer = comObject.getLowerBound(0)
            Dim upperBound As Integer = comObject.getUpperBound(0)
            ' A 1D input becomes a single column, n rows by 1 column.
            Dim array(upperBound - lowerBound, 0) As T
            For i As Integer = 0 To upperBound - lowerBound
                array(i, 0) = comObject(i + lowerBound)
            Next
            Return array
        ElseIf TypeName(comObject) Like "*(,)" Then
            Dim firstDimLb As Integer = comObject.getLowerBound(0)
            Dim firstDimUb As Integer = comObject.getUpperBound(0)
            Dim secondDimLb As Integer = comObject.getLowerBound(1)
            Dim secondDimUb As Integer = comObject.getUpperBound(1)
            Dim array(firstDimUb - firstDimLb, secondDimUb - secondDimLb) As T
            For i As Integer = 0 To firstDimUb - firstDimLb
                For j As Integer = 0 To secondDimUb - secondDimLb
                    array(i, j) = comObject(i + firstDimLb, j + secondDimLb)
                Next
            Next
            Return array
        Else
            Return Nothing
        End If
    End Function

	' Given a COM object 2D range, return an System.Array corresponding
	' to the input range: an Object(,) or a Double(,), or Nothing for
	' inputs of any other type.
	Friend Function ComObjectToArray2D(ByVal comObject As Object) As System.Array
		' Only these exact type names are converted. Double arrays keep their Double element type.
		' Any other element type, such as String(), returns Nothing, unlike the generic overloads,
		' which accept any "*()" or "*(,)".
		Select Case TypeName(comObject)
			Case "Range"
				Dim rowCount As Integer = comObject.rows.count
				Dim columnCount As Integer = comObject.columns.count
				Dim array(rowCount - 1, columnCount - 1) As Object
				For i As Integer = 0 To rowCount - 1
					For j As Integer = 0 To columnCount - 1
						array(i, j) = comObject(i + 1, j + 1).value
					Next
				Next
				Return array
			Case "Object()"
				Dim lowerBound As Integer = comObject.getLowerBound(0)
				Dim upperBound As Integer = comObject.getUpperBound(0)
				Dim array(upperBound - lowerBound, 0) As Object
				For i As Integer = 0 To upperBound - lowerBound
					array(i, 0) = comObject(i + lowerBound)
				Next
				Return array
			Case "Double()"
				Dim lowerBound As Integer = comObject.getLowerBound(0)
				Dim upperBound As Integer = comObject.getUpperBound(0)
				Dim array(upperBound - lowerBound, 0) As Double
				For i As Integer = 0 To upperBound - lowerBound
					array(i, 0) = comObject(i + lowerBound)
				Next
				Return array
			Case "Object(,)"
				Dim firstDimLb As Integer = comObject.getLowerBound(0)
				Dim firstDimUb As Integer = comObject.getUpperBound(0)
				Dim secondDimLb As Integer = comObject.getLowerBound(1)
				Dim secondDimUb As Integer = comObject.getUpperBound(1)
				Dim array(firstDimUb - firstDimLb, secondDimUb - secondDimLb) As Object
				For i As Integer = 0 To firstDimUb - firstDimLb
					For j As Integer = 0 To secondDimUb - secondDimLb
						array(i, j) = comObject(i + firstDimLb, j + secondDimLb)
					Next
				Next
				Return array
			Case "Double(,)"
				Dim firstDimLb As Integer = comObject.getLowerBound(0)
				Dim firstDimUb As Integer = comObject.getUpperBound(0)
				Dim secondDimLb As Integer = comObject.getLowerBound(1)
				Dim secondDimUb As Integer = comObject.getUpperBound(1)
				Dim array(firstDimUb - firstDimLb, secondDimUb - secondDimLb) As Double
				For i As Integer = 0 To firstDimUb - firstDimLb
					For j As Integer = 0 To secondDimUb - secondDimLb
						array(i, j) = comObject(i + firstDimLb, j + secondDimLb)
					Next
				Next
				Return array
			Case Else
				Return Nothing
		End Select
	End Function

End Module
