Imports com.sap.bi.et.selector.api

Namespace variables
Public Class BExMemberSetVariable
	Inherits BExVariable
#Region "constants"
	Public Const cEmptyKey As String = " "
#End Region

#Region "private members"
	Private pLastSortOrder As SELTPresentation
#End Region

#Region "members"
	Private pObjectValues As SortedList
#End Region

#Region "accessor methods"
#End Region

#Region "construction & destruction"
	Protected Overrides Sub Create(ByRef iVarDefn As BExDeSer_VariableDefinition, Optional ByRef iObjectValues As ArrayList = Nothing)
		Try
			pObjectValues = New SortedList
			MyBase.Create(iVarDefn, iObjectValues)

			'if empty is possible: add empty entry for unassigned values as first list entry
			Dim lIDValue As BExDeSer_Value
			lIDValue = New BExDeSer_Value
			lIDValue.LOW_EXT = cEmptyKey
			lIDValue.LOWTXT = ""
			Dim lMemValue As New BExMemberSetValue(lIDValue)
			lMemValue.SetPresentation(SELTPresentation.Text)
			pObjectValues.Add(lMemValue.Presentation, lMemValue)

			Dim lObjectValue As BExDeSer_ObjectValue
			For Each lObjectValue In iObjectValues
				'sort objects on display text
				lIDValue = New BExDeSer_Value
				lIDValue.LOW_EXT = lObjectValue.NAME
				lIDValue.LOWTXT = lObjectValue.TEXT
				lMemValue = New BExMemberSetValue(lIDValue)
				lMemValue.SetPresentation(SELTPresentation.Text)
				' A TEXT equal to the text of an earlier entry makes Add throw and ends the
				' fill.
				pObjectValues.Add(lMemValue.Presentation, lMemValue)
			Next lObjectValue

			pLastSortOrder = SELTPresentation.Text

		Catch ex As Exception
		End Try
	End Sub
#End Region

#Region "public properties"
#End Region

#Region "Public Methods"
	Public Function GetObjectValues() As SortedList
		Return pObjectValues
	End Function

	Public Sub SortObjectValues(ByVal iPresentation As SELTPresentation)
		Dim lObjValues As New SortedList
		Dim lValue As BExMemberSetValue

		' Create sets Text, so a first call with Text changes nothing.
		If pLastSortOrder = iPresentation Then Exit Sub

		Try
			For Each lValue In pObjectValues.Values
				lValue.SetPresentation(iPresentation)
				' Add throws when two values render to the same text; every value then gets its
				' old presentation back and the old list and order are kept.
				lObjValues.Add(lValue.Presentation, lValue)
			Next
		Catch
			For Each lValue In pObjectValues.Values
				lValue.SetPresentation(pLastSortOrder)
			Next
			Throw
		End Try

		pObjectValues = lObjValues

		pLastSortOrder = iPresentation
	End Sub

	''' <summary>
	''' Linear scan, as the list is keyed by presentation. Returns -1 if absent; the index follows
	''' the current sort order.
	''' </summary>
	Public Function GetIndexForKey(ByVal iKey As String) As Integer
		Dim lIndex As Integer = -1
		Dim lMemberSetValue As BExMemberSetValue
		Dim lCount As Integer
		For lCount = 0 To pObjectValues.Count - 1
			lMemberSetValue = DirectCast(pObjectValues.GetByIndex(lCount), BExMemberSetValue)
			If lMemberSetValue.Key.Equals(iKey) Then
				lIndex = lCount
				Exit For
			End If
		Next
		Return lIndex
	End Function

#End Region
End Class
End Namespace
