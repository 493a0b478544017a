' Holds the list of values for one BEx variable and picks the right value wrapper for each entry
' from the owning variable's type and parameter selection. VariableValueFactory builds the list
' from deserialized value records. AddValue appends user-supplied VariableValue structures through
' the same type dispatch. Both accept only entries whose handle and name match the variable. The
' list does not exist until VariableValueFactory has run, so Count, Item, RemoveAll, AddValue and
' enumeration all depend on that call coming first; BExVariable creates one instance in its
' constructor and fills it through CreateInternal.
Imports System.Collections

Namespace variables


    Public Class BExValues
        Implements IEnumerable


        ''' <summary>
        ''' Holds BExValue subclasses; each call to VariableValueFactory sets it to a fresh
        ''' ArrayList, which discards whatever was there before.
        ''' </summary>
        Protected oVariableValues As IList
        ''' <summary>
        ''' Owning variable whose Handle, Name, VarType and ParameterSelection steer both matching
        ''' and the choice of wrapper; the constructor rejects Nothing and VariableValueFactory
        ''' reassigns it when a record matches.
        ''' </summary>
        Private pVariable As BExVariable

        ''' <summary>
        ''' Lets the collection be walked with For Each, as BExVariable.GetValueAsText does, by
        ''' handing out the list's own enumerator.
        ''' </summary>
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return oVariableValues.GetEnumerator
        End Function
        ''' <summary>
        ''' Requires a non-null owner; BExVariable passes itself here from its own constructor.
        ''' </summary>
        Public Sub New(ByVal iVAriable As BExVariable)
            pVariable = iVAriable
            If pVariable Is Nothing Then
                Throw New Exception("BExValues.Constructor: BExVAriable is nothing")
            End If
        End Sub

        Public Structure VariableValue
            ' This is a structure to provide all the informaiton which the user may give to define a value
            ' of a variable.
            Public LowInt As String
            Public HighInt As String
            Public [Operator] As String
            Public Sign As String
            ''' <summary>
            ''' AddValue requires VarID to equal the variable's Name and VarHandle to equal its
            ''' Handle; otherwise the value is dropped without any error.
            ''' </summary>
            Public VarID As String
            Public VarHandle As String
            Public VarLowText As String
            Public VarHighText As String
            Public VarHighExt As String
            Public VarLowExt As String
        End Structure

        Public Enum BExTextType
            [Short]
            Middle
            [Long]
        End Enum

        ''' <summary>
        ''' VariableValueFactory passes Low when it wraps single-value and multiple-value
        ''' characteristic entries; AddValue does not pass it.
        ''' </summary>
        Public Enum BExOptions
            Low
            High
        End Enum


        ''' <summary>
        ''' Requires VariableValueFactory to have created the list.
        ''' </summary>
        Public Function Count() As Integer
            Return oVariableValues.Count()
        End Function

        Public Function Item(ByVal iVarIndex As Integer) As BExValue
            ' This method returns the value of a BEx Variable at a particular index of the BEx Variable Values Collection
            Try
                ' The list stores plain objects, so the element is converted to BExValue on
                ' assignment; an index outside 0 to Count minus 1 makes the list throw, and the
                ' catch rewraps that with the index in the message.
                Item = oVariableValues.Item(iVarIndex)
            Catch ex As Exception
                Throw New Exception("Invalid VarIndex: " & iVarIndex.ToString, ex)
            End Try
        End Function

        Public Sub RemoveAll()
            ' This method clears the collection of all values.
            oVariableValues.Clear()
        End Sub

        Public Sub AddValue(ByVal iValue As VariableValue)
            ' This method sets a value to a particular BEx Value.
            If iValue.VarHandle = pVariable.Handle And iValue.VarID = pVariable.Name Then
                Select Case pVariable.VarType
                    Case BExVariable.VariableType.HierarchyNode
                        ' Hierarchy-node variables take a value only for single or multiple
                        ' selection, and any other selection adds nothing. Unlike the
                        ' characteristic branch, single selection here appends without clearing.
                        Select Case pVariable.ParameterSelection
                            Case BExVariable.VariableParameterSelection.SingleValue
                                oVariableValues.Add(New BExHierarchyNodeValue(iValue))
                            Case BExVariable.VariableParameterSelection.MultipleValue
                                oVariableValues.Add(New BExHierarchyNodeValue(iValue))
                            Case Else
                        End Select

                    Case BExVariable.VariableType.Hiearchy
                        oVariableValues.Add(New BExHierarchyValue(iValue))
                    Case BExVariable.VariableType.Formula
                        oVariableValues.Add(New BExFormulaValue(iValue))
                    Case BExVariable.VariableType.Text
                        oVariableValues.Add(New BExTextValue(iValue))
                    Case Else
                        Select Case pVariable.ParameterSelection
                            Case BExVariable.VariableParameterSelection.SingleValue
                                ' Single-value characteristics keep at most one entry: the list is
                                ' emptied first, so a second AddValue replaces the first value
                                ' instead of adding to it.
                                oVariableValues.Clear()
                                oVariableValues.Add(New BExCharacteristicValue(iValue))
                            Case BExVariable.VariableParameterSelection.MultipleValue
                                oVariableValues.Add(New BExCharacteristicValue(iValue))
                            Case BExVariable.VariableParameterSelection.SelectOption
                                oVariableValues.Add(New BExSelectOptionCharacteristicValue(iValue))
                            Case BExVariable.VariableParameterSelection.Interval
                                oVariableValues.Add(New BExIntervalCharacteristicValue(iValue))
                            Case BExVariable.VariableParameterSelection.ValueSet
                                oVariableValues.Add(New BExCharacteristicValue(iValue))
                            ' Selections with no branch here, such as PreQuery, leave the list
                            ' unchanged.
                            Case Else
                        End Select
                End Select
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds the list from deserialized records. Every record is scanned, and only those
        ''' whose VAR_ID handle and VNAM match the definition contribute values, so several matching
        ''' records all append. With no match the list ends up empty. The definition must already be
        ''' loaded, because Handle, Name, VarType and ParameterSelection all read it.
        ''' </summary>
        Friend Sub VariableValueFactory(ByVal iVarDefn As BExVariable, ByRef iVarValues As ArrayList)
            Dim oVarValue As com.sap.bi.et.analyzer.api.variables.BExDeSer_VariableValues
            Dim oValue As com.sap.bi.et.analyzer.api.variables.BExDeSer_Value

            oVariableValues = New ArrayList
            For Each oVarValue In iVarValues
                If oVarValue.VAR_ID.HANDLE = iVarDefn.Handle And oVarValue.VAR_ID.VNAM = iVarDefn.Name Then
                    ' Binds this collection to the definition it was filled from, so later
                    ' AddValue calls compare against the same variable.
                    pVariable = iVarDefn
                    Select Case iVarDefn.VarType
                        Case BExVariable.VariableType.HierarchyNode
                            Select Case iVarDefn.ParameterSelection
                                Case BExVariable.VariableParameterSelection.SingleValue

                                    For Each oValue In oVarValue.Values
                                        oVariableValues.Add(New BExHierarchyNodeValue(oValue))
                                    Next
                                Case BExVariable.VariableParameterSelection.MultipleValue

                                    For Each oValue In oVarValue.Values
                                        oVariableValues.Add(New BExHierarchyNodeValue(oValue))
                                    Next
                                Case Else
                            End Select

                        Case BExVariable.VariableType.Hiearchy
                            For Each oValue In oVarValue.Values
                                oVariableValues.Add(New BExHierarchyValue(oValue))
                            Next
                        Case BExVariable.VariableType.Formula
                            For Each oValue In oVarValue.Values
                                oVariableValues.Add(New BExFormulaValue(oValue))
                            Next
                        Case BExVariable.VariableType.Text
                            For Each oValue In oVarValue.Values
                                oVariableValues.Add(New BExTextValue(oValue))
                            Next
                        Case Else
                            ' GetCharacteristicValues
                            Select Case iVarDefn.ParameterSelection
                                Case BExVariable.VariableParameterSelection.SingleValue
                                    For Each oValue In oVarValue.Values
                                        ' Single and multiple characteristic entries are wrapped
                                        ' with BExOptions.Low, which the other characteristic
                                        ' wrappers do not receive.
                                        oVariableValues.Add(New BExCharacteristicValue(oValue, BExOptions.Low))
                                    Next
                                Case BExVariable.VariableParameterSelection.MultipleValue
                                    For Each oValue In oVarValue.Values
                                        oVariableValues.Add(New BExCharacteristicValue(oValue, BExOptions.Low))
                                    Next
                                Case BExVariable.VariableParameterSelection.SelectOption
                                    For Each oValue In oVarValue.Values
                                        oVariableValues.Add(New BExSelectOptionCharacteristicValue(oValue))
                                    Next
                                Case BExVariable.VariableParameterSelection.Interval
                                    For Each oValue In oVarValue.Values
                                        oVariableValues.Add(New BExIntervalCharacteristicValue(oValue))
                                    Next
                                Case BExVariable.VariableParameterSelection.ValueSet

                                    ' Counts the records in this value set so that the empty case
                                    ' can be told apart below.
                                    Dim i As Integer = 0
                                    Dim oFixValue As com.sap.bi.et.analyzer.api.variables.BExDeSer_Value = Nothing
                                    For Each oValue In oVarValue.Values
                                        i += 1
                                        oVariableValues.Add(New BExMemberSetValue(oValue))
                                    Next
                                    'up to now BEx creates no empty value set
                                    'but in principle it is allowed not to input values
                                    'therefore fix this here
                                    If i = 0 Then
                                        oFixValue.LOW = " "
                                        oFixValue.LOW_EXT = ""
                                        oVariableValues.Add(New BExMemberSetValue(oFixValue))
                                    End If
                            End Select
                    End Select

                End If
            Next oVarValue
        End Sub


    End Class

End Namespace
