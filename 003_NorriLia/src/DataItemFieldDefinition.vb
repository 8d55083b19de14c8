''' <summary>
''' Holds the fixed description of one data item field: its name, value type, a database expression
''' for each app mode, and several flags and limits. Every value is set once by the constructor, and
''' nothing in the class changes it afterwards; the properties only read it back. DatabaseField is
''' the only member with logic, choosing and defaulting the database expression by mode.
''' </summary>
Public Class DataItemFieldDefinition
    Private ReadOnly m_Field As String
    Private ReadOnly m_Type As MELRETIXDataItemBase.ItemDataTypes
    ''' <summary>
    ''' Three entries, indexed 0 for APPMODE_ACC, 1 for APPMODE_DIST and 2 for every other mode;
    ''' DatabaseField treats Nothing and a blank string differently.
    ''' </summary>
    Private ReadOnly m_dbField(2) As String
    Private ReadOnly m_Query As Integer
    Private ReadOnly m_Readonly As Boolean
    Private ReadOnly m_StrSize As Integer
    Private ReadOnly m_NoHide As Boolean
    Private ReadOnly m_ExcludeFromTemplates As Boolean
    ''' <summary>
    ''' Only field is required; passing Nothing explicitly for dbA, dbS or dbP, rather than leaving
    ''' the default empty string, makes DatabaseField return an empty string for that mode.
    ''' </summary>
    Public Sub New(field As String, Optional type As MELRETIXDataItemBase.ItemDataTypes = MELRETIXDataItemBase.ItemDataTypes.dtString,
                   Optional dbA As String = "", Optional dbS As String = "", Optional dbP As String = "",
                   Optional query As Integer = 1, Optional [readOnly] As Boolean = False, Optional maxStrSize As Integer = 0, Optional noHide As Boolean = False, Optional exTpl As Boolean = False)
        m_Field = field
        m_Type = type
        m_dbField(0) = dbA
        m_dbField(1) = dbS
        m_dbField(2) = dbP
        m_Query = query
        m_Readonly = [readOnly]
        m_StrSize = maxStrSize
        m_NoHide = noHide
        m_ExcludeFromTemplates = exTpl
    End Sub
    ReadOnly Property Field As String
        Get
            Return m_Field
        End Get
    End Property
    ReadOnly Property Type As MELRETIXDataItemBase.ItemDataTypes
        Get
            Return m_Type
        End Get
    End Property
    Function DatabaseField(mode As MELRETIXNetSystem.AppModes) As String
        Select Case mode
            Case MELRETIXNetSystem.AppModes.APPMODE_ACC
                ' Nothing is tested before IsNullOrWhiteSpace because that test is also true for
                ' Nothing; swapping them would turn Nothing into the bracketed name. Example:
                ' field "Price" with dbA omitted gives "[Price]", while dbA "p.Cost" gives
                ' "p.Cost".
                If m_dbField(0) Is Nothing Then
                    Return String.Empty
                ElseIf String.IsNullOrWhiteSpace(m_dbField(0)) Then
                    Return String.Format("[{0}]", m_Field)
                Else
                    Return m_dbField(0)
                End If
            Case MELRETIXNetSystem.AppModes.APPMODE_DIST
                If m_dbField(1) Is Nothing Then
                    Return String.Empty
                ElseIf String.IsNullOrWhiteSpace(m_dbField(1)) Then
                    Return String.Format("[{0}]", m_Field)
                Else
                    Return m_dbField(1)
                End If
            Case Else
                If m_dbField(2) Is Nothing Then
                    Return String.Empty
                ElseIf String.IsNullOrWhiteSpace(m_dbField(2)) Then
                    Return String.Format("[{0}]", m_Field)
                Else
                    Return m_dbField(2)
                End If
        End Select
    End Function
    ReadOnly Property Query As Integer
        Get
            Return m_Query
        End Get
    End Property
    ReadOnly Property [Readonly] As Boolean
        Get
            Return m_Readonly
        End Get
    End Property
    ReadOnly Property MaxStrSize As Integer
        Get
            Return m_StrSize
        End Get
    End Property
    ReadOnly Property NoHide As Boolean
        Get
            Return m_NoHide
        End Get
    End Property
    ReadOnly Property ExcludeFromTemplates As Boolean
        Get
            Return m_ExcludeFromTemplates
        End Get
    End Property
End Class
