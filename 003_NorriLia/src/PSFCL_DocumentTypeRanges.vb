' Declares PSFCI_DocumentTypeRange as this list's item type and seeds each new range with access
' 3. Numbering runs from 1 to 999999999, with the next number starting at the first.
Option Explicit On
Option Strict On

Partial Public Class PSFCL_DocumentTypeRanges
    Inherits MELRETIXDataListBase

#Region "Partial Implementations"
    'This are Implemented by the class author - do not remove
    Private Shared ReadOnly Property TheItemType() As Type
        Get
            Return GetType(PSFCI_DocumentTypeRange)
        End Get
    End Property

    Private Shared Sub PSFCL_DocumentTypeRanges_OnSetItemDefaults(sender As Object, e As SetItemDefaultsEventArgs) Handles Me.SetItemDefaults
        With e.DataItem
            .InitValue(PSFCI_DocumentTypeRange.FieldIndices.ciAccess, 3)
            .InitValue(PSFCI_DocumentTypeRange.FieldIndices.ciFirstNumber, 1)
            .InitValue(PSFCI_DocumentTypeRange.FieldIndices.ciNextNumber, 1)
            ' The default last number leaves room for a nine-digit range.
            .InitValue(PSFCI_DocumentTypeRange.FieldIndices.ciLastNumber, 999999999)
        End With
    End Sub
#End Region
End Class
