''' <summary>
''' The values SelStructureMemberSelections offers the selector, rebuilt by each LoadValues.
''' </summary>
Partial Friend Class SelStructureMemberSelections

    Private pSelectionValues As SelStructureMemberValues

End Class
