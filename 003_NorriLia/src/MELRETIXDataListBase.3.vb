' Enumerates a parent data list by index: the enumerator stores only the parent and a position,
' and each Current and MoveNext call re-reads the parent's Count and items.
Imports System.ComponentModel
Imports System.Runtime.InteropServices

''' -----------------------------------------------------------------------------
''' <summary>
''' A generic data list, which can contain any other object which 
''' inherits from Data class.
''' Also handles the interface for IBindingList to enable binding
''' controls to this collection.
''' </summary>
''' -----------------------------------------------------------------------------
<ComVisible(False)> _
Partial Public MustInherit Class MELRETIXDataListBase
    Implements Collections.IEnumerable _
    , Collections.ICollection _
    , Collections.IList _
    , ComponentModel.ITypedList _
    , ComponentModel.IBindingList _
    , ComponentModel.ICancelAddNew _
    , IPSFNetDataList _
    , IDisposable _
    , IPSFSerialiseXml _
    , INotifyPropertyChanged
#Region "Private Class used to store each row and column value"
    Private Class DCollEnum
        Implements IEnumerator
        ''' <summary>
        ''' Integer.MinValue marks "not started"; every negative position is treated as before the
        ''' first item.
        ''' </summary>
        Private m_Pos As Integer = Integer.MinValue
        Private m_Parent As IPSFNetDataList

        Sub New(ByVal parentDataList As IPSFNetDataList)
            Me.m_Parent = parentDataList
            m_Pos = Integer.MinValue
        End Sub
        Protected ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
            Get
              ' Reading Current before the first MoveNext, or after it has returned False, throws
              ' error 1018.
              If m_Pos < 0 Then Throw New MelretixInvalidOperationException(MELRETIXErrors.FormatMessage(1018))
              If m_Pos >= m_Parent.Count Then Throw New MelretixInvalidOperationException(MELRETIXErrors.FormatMessage(1018))
              Return m_Parent.Item(m_Pos)
            End Get
        End Property

        Protected Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
            ' The first call moves from the marker to 0; with Count 2, positions 0 and 1 return
            ' True and the third call reaches 2 and returns False.
            If m_Pos < 0 Then
                m_Pos = 0
            Else
              m_Pos += 1
            End If
            If m_Pos >= m_Parent.Count Then Return False
            Return True
        End Function

        Protected Sub Reset() Implements System.Collections.IEnumerator.Reset
            ' Restoring the marker makes the next MoveNext start again at 0.
            m_Pos = Integer.MinValue
        End Sub
    End Class
#End Region
End Class
