' Loads one document-status row by its status code and normalises field values as they are set.
' LoadData builds a single-row query on MP_DOCSTATUS, filtered by the key that SetKeyFromData
' builds from the status field, and hands it to OnLoadData with the field's query number. Any
' exception is traced and puts the item into the error state. The ValueSet handler rewrites the
' flag fields to "Y"/"N" and forces the coded fields into their allowed values.
Option Explicit On
Option Strict On

Partial Public Class PSFCI_DocumentStatus
    Inherits MELRETIXDataItemBase

#Region "Partial Implementations"
    'These are Implemented by the class author - do not remove
    Protected Overrides Sub LoadData(index As Integer)
        ' New or unavailable items are never loaded, and an item without a key is switched to the
        ' new state rather than queried.
        If TheCurrentState = DataStates.PSFDS_NEW OrElse TheCurrentState = DataStates.PSFDS_UNAVAILABLE Then Return
        If KeyHasBeenSet = False Then
            TheCurrentState = DataStates.PSFDS_NEW
            Return
        End If

        Try
            Dim evalNum As Integer = MyFieldDefinitions(index).Query
            ' A field with no query number of its own falls back to query 1, but only until the
            ' state has been tested; after that, such fields trigger no load.
            If evalNum <= 0 Then
                If TheStateHasBeenTested Then Return
                evalNum = 1
            End If

            'CODE_BLOCK_BEGIN
            Using sql As New MelretixSqlHelper(TheDatabase)
                sql.AddStatement()
                sql.NoTableLocks = True
                sql.AddTable("[MP_DOCSTATUS]")
                sql.SetLimit(1)
                sql.AddStatementPredicate(TheKey)
                OnLoadData(evalNum, sql)
            End Using
            'CODE_BLOCK_END


        Catch ex As Exception
            CUtils.TraceException(ex)
            TheCurrentState = DataStates.PSFDS_ERROR
        End Try
    End Sub

    Protected Overrides Sub SetKeyFromData()
        If FieldHasValue(FieldIndices.ciStatus) = True Then
            ' The status text goes through CUtils.QuoteForSQL before it is appended to the
            ' predicate, so the key is a ready-made WHERE fragment.
            TheKey = "[POPSTATUS]=" & CUtils.QuoteForSQL(FieldValueAsString(FieldIndices.ciStatus))
        Else
            TheKey = String.Empty
        End If
    End Sub

    Private Sub _OnValueSet(sender As Object, e As ValueSetEventArgs) Handles Me.ValueSet
        Select Case CType(e.FieldIndex, FieldIndices)
            Case FieldIndices.ciSetDetails, FieldIndices.ciAutoPrint, FieldIndices.ciCommitAmount, FieldIndices.ciFixed
                ' Any value VarAsBool reads as true is stored as "Y" and everything else as "N",
                ' so these four fields only ever hold one of those two letters.
                If CUtils.VarAsBool(ValueArray(e.FieldIndex)) = True Then
                    ValueArray(e.FieldIndex) = "Y"
                Else
                    ValueArray(e.FieldIndex) = "N"
                End If
            Case FieldIndices.ciSetDocument
                ValueArray(e.FieldIndex) = CUtils.VarIsOneOf(ValueArray(e.FieldIndex), "NA", String.Empty)
            Case FieldIndices.ciSetLinked
                ValueArray(e.FieldIndex) = CUtils.VarIsOneOf(ValueArray(e.FieldIndex), "NBFA", "N")
            Case FieldIndices.ciStockLink
                Dim value As String = CUtils.VarAsStr(ValueArray(e.FieldIndex))
                ' The check is an exact, case-sensitive match against seven codes, so "all" or a
                ' padded "ALL " is cleared to empty.
                If value = "ALL" OrElse value = "DALL" OrElse value = "ADD" OrElse value = "REM" OrElse value = "ORD" OrElse value = "RTN" OrElse value = "CAN" Then
                    'Valid
                Else
                    ValueArray(e.FieldIndex) = String.Empty
                End If
            Case FieldIndices.ciDispute
                ' The value is title-cased before the check, and anything outside Never, Query or
                ' Always, including empty, becomes "Always".
                Dim evalNum As String = CUtils.TitleCase(CUtils.VarAsStr(ValueArray(e.FieldIndex)))
                If (evalNum = "Never") OrElse _
                    (evalNum = "Query") OrElse _
                    (evalNum = "Always") Then
                    'Valid No Action Needed
                Else
                    evalNum = "Always"
                End If
                ValueArray(e.FieldIndex) = evalNum
            ' Advance values are kept as given.
            Case FieldIndices.ciAdvance
        End Select
    End Sub
#End Region
End Class
