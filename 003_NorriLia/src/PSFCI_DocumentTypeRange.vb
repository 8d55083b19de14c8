' Loads one document-type range row by its numeric ID and manages the comment item attached to it.
' LoadData follows the same single-row pattern as the status item but takes its table name from
' TableName for TBL_DTRNG. The comment is fetched lazily through AssocItem using the COMMID field
' and cached in m_Comment. The cache is freed when data is cleared or COMMID changes, is marked
' deleted with the range, and counts toward IsModified.
Option Explicit On
Option Strict On

Partial Public Class PSFCI_DocumentTypeRange
    Inherits MELRETIXDataItemBase

#Region "Partial Implementations"
    ''' <summary>
    ''' Cached comment item; stays Nothing until AssocItem asks for a comment.
    ''' </summary>
    Private m_Comment As IPSFNetDataItem

    'These are Implmented by the class author - do not remove
    Protected Overrides Sub LoadData(index As Integer)
        If TheCurrentState = DataStates.PSFDS_NEW OrElse TheCurrentState = DataStates.PSFDS_UNAVAILABLE Then Return
        If KeyHasBeenSet = False Then
            TheCurrentState = DataStates.PSFDS_NEW
            Return
        End If

        Try
            Dim evalNum As Integer = MyFieldDefinitions(index).Query
            If evalNum <= 0 Then
                If TheStateHasBeenTested Then Return
                evalNum = 1
            End If

            'CODE_BLOCK_BEGIN
            Using sql As New MelretixSqlHelper(TheDatabase)
                sql.AddStatement()
                sql.NoTableLocks = True
                sql.AddTable(TableName(MELRETIXNetSystem.TableNames.TBL_DTRNG))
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
        If FieldHasValue(FieldIndices.ciId) = True Then
            ' ID is an integer field, so it is appended without quoting, e.g. ID 12 gives
            ' "[ID]=12".
            TheKey = "[ID]=" & FieldValueAsString(FieldIndices.ciId)
        Else
            TheKey = String.Empty
        End If
    End Sub

    Protected Overrides Sub OnCopyData(ByRef sourceDataItem As IPSFNetDataItem)
        MyBase.OnCopyData(sourceDataItem)
        ' A copied range starts with COMMID 0, so it carries no comment id from the source.
        ValueArray(FieldIndices.ciCommId) = 0
    End Sub

    Private Sub PSFCI_DocumentTypeRange_OnMarkDeleted(Sender As Object, e As EventArgs) Handles Me.MarkedAsDeleted
        If m_Comment Is Nothing = False Then
            m_Comment.MarkDeleted()
        End If
    End Sub

    Private Sub PSFCI_DocumentTypeRange_OnClearData(Sender As Object, e As EventArgs) Handles Me.DataCleared
        MELRETIXDataItemBase.FreeObject(m_Comment)
    End Sub

    Protected Overrides ReadOnly Property IsModified() As Boolean
        Get
            If MyBase.IsModified = True Then Return True
            ' An edited comment makes the range itself report as modified, even when none of its
            ' own fields changed.
            If m_Comment Is Nothing = False AndAlso m_Comment.Modified = True Then Return True
            Return False
        End Get
    End Property

    Protected Overrides Function AssocItem(typeOfData As DataTypes) As IPSFNetDataItem
        Select Case typeOfData
            Case DataTypes.PSFDT_COMMENT : Return GetCommentDataItem(m_Comment, FieldIndices.ciCommId, False)
            Case Else : Return MyBase.AssocItem(typeOfData)
        End Select
    End Function

    Private Sub _OnValueSet(sender As Object, e As ValueSetEventArgs) Handles Me.ValueSet
        Select Case CType(e.FieldIndex, FieldIndices)
            Case FieldIndices.ciCommId
                ' Changing COMMID drops the cached comment, so the next AssocItem call fetches the
                ' item for the new id.
                FreeObject(m_Comment)
        End Select
    End Sub
#End Region
End Class
