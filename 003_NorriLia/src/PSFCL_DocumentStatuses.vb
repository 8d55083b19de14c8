' Declares PSFCI_DocumentStatus as this list's item type and seeds each new item with defaults.
' The flag fields start at "N" and Dispute starts at "Never", which are values the item's ValueSet
' handler keeps unchanged.
Option Explicit On
Option Strict On

Partial Public Class PSFCL_DocumentStatuses
    Inherits MELRETIXDataListBase

#Region "Partial Implementations"
    'These are Implemented by the class author - do not remove
    Private Shared ReadOnly Property TheItemType() As Type
        Get
            Return GetType(PSFCI_DocumentStatus)
        End Get
    End Property

    Private Shared Sub PSFCL_DocumentStatuses_OnSetItemDefaults(sender As Object, e As SetItemDefaultsEventArgs) Handles Me.SetItemDefaults
        With e.DataItem
            .InitValue(PSFCI_DocumentStatus.FieldIndices.ciSetDetails, "N")
            .InitValue(PSFCI_DocumentStatus.FieldIndices.ciSetLinked, "N")
            .InitValue(PSFCI_DocumentStatus.FieldIndices.ciAutoPrint, "N")
            .InitValue(PSFCI_DocumentStatus.FieldIndices.ciCommitAmount, "N")
            .InitValue(PSFCI_DocumentStatus.FieldIndices.ciFixed, "N")
            ' "Never" matches one of the three dispute values the item accepts as they are.
            .InitValue(PSFCI_DocumentStatus.FieldIndices.ciDispute, "Never")
        End With
    End Sub
#End Region
End Class
