Imports System.ComponentModel
Imports System.Runtime.InteropServices

#Region " MELRETIXDataList e.t.c. "

''' <summary>
''' <para>Abstract (MustInherit) base class for MELRETIX data IList implementations.</para>
''' </summary>
''' <remarks>
''' <para>The purpose of having an abstract class is so that common implementation may be 
''' shared between the generic versions of MelretixDataList(Of T) as well as custom implementations
''' of strongly typed datalists.</para>
''' <para>Implementions should provide IndexOf e.g. "Public Overloads Overrides Function IndexOf(ByVal item As <strong>XYZ</strong>) As Integer"</para>
''' </remarks>
Partial Public MustInherit Class MELRETIXDataListBase
    Implements ICollection, IList, ITypedList, IBindingList, ICancelAddNew
    Implements IPSFNetDataList, IPSFSerialiseXml
    Implements INotifyPropertyChanged

    Private Class DCollEnum
        Implements IEnumerator

        ''' <summary>
        ''' Integer.MinValue marks the position before the first item. Current and MoveNext
        ''' treat any negative position that way.
        ''' </summary>
        Private m_Pos As Integer = Integer.MinValue
        Private m_Parent As MELRETIXDataListBase

        ''' <summary>
        ''' The field is MELRETIXDataListBase, so the argument must actually be one. Any other
        ''' IPSFNetDataList fails when it is assigned.
        ''' </summary>
        Public Sub New(ByVal parentDataList As IPSFNetDataList)
            m_Parent = parentDataList
            m_Pos = Integer.MinValue
        End Sub

        Protected ReadOnly Property Current() As Object Implements IEnumerator.Current
            Get
                If m_Pos < 0 Then
                    Throw New MelretixInvalidOperationException(MELRETIXErrors.FormatMessage(1018))
                End If
                ' Count is read on every access, so removing items during enumeration makes
                ' Current throw instead of returning a stale item.
                If m_Pos >= m_Parent.Count Then
                    Throw New MelretixInvalidOperationException(MELRETIXErrors.FormatMessage(1018))
                End If
                Return m_Parent.Item(m_Pos)
            End Get
        End Property

        Protected Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            Dim result As Boolean
            ' The first MoveNext moves to 0, so an empty list returns False at once.
            If m_Pos < 0 Then
                m_Pos = 0
            Else
                m_Pos += 1
            End If
            If m_Pos >= m_Parent.Count Then
                result = False
            Else
                result = True
            End If
            Return result
        End Function

        ''' <summary>
        ''' This returns to the before-first state, so the next MoveNext starts again at item 0.
        ''' </summary>
        Protected Sub Reset() Implements IEnumerator.Reset
            m_Pos = Integer.MinValue
        End Sub
    End Class

End Class
#End Region     ' MelretixDataList e.t.c.
