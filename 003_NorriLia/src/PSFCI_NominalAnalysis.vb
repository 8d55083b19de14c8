''' <summary>
''' One nominal analysis code row from [D_NOMANALYSIS]. It holds a lazily created keylist item,
''' freed when KEYLIST changes or the data is cleared.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class PSFCI_NominalAnalysis

    Inherits MELRETIXDataItemBase

    <System.Runtime.InteropServices.ComVisible(False)>
    Public Enum FieldIndices
        ciId
        ciCode
        ciTitle
        ciPosFrom
        ciPosTo
        ciNavigate
        ciProtected
        ciRequired
        ciKeyList
        FieldCount
    End Enum

    Friend Const MyType As DataTypes = DataTypes.PSFDT_NOMAN

    ''' <summary>
    ''' Entries are indexed by FieldIndices and must keep the enum's order. The CODE field maps to
    ''' the ANALYSISCODE column, which is also the name SetKeyFromData uses.
    ''' </summary>
    Friend Shared MyFieldDefinitions() As DataItemFieldDefinition = _
         {New DataItemFieldDefinition("ID", ItemDataTypes.dtInteger, "", "", "", _
                                    affects.Nothing, True, 0, False, True), _
          New DataItemFieldDefinition("CODE", ItemDataTypes.dtInteger, "ANALYSISCODE", "ANALYSISCODE", "ANALYSISCODE", _
                                    affects.Nothing, True, 0, True, False), _
          New DataItemFieldDefinition("TITLE", ItemDataTypes.dtString, "", "", "", _
                                    affects.AccountNumber, False, Int(40), True, False), _
          New DataItemFieldDefinition("POSFROM", ItemDataTypes.dtInteger, "", "", "", _
                                    affects.AccountNumber, False, 0, False, False), _
          New DataItemFieldDefinition("POSTO", ItemDataTypes.dtInteger, "", "", "", _
                                    affects.AccountNumber, False, 0, False, False), _
          New DataItemFieldDefinition("NAVIGATE", ItemDataTypes.dtInteger, "", "", "", _
                                    affects.AccountNumber, False, 0, False, False), _
          New DataItemFieldDefinition("PROTECTED", ItemDataTypes.dtString, "", "", "", _
                                    affects.AccountNumber, False, -1, False, False), _
          New DataItemFieldDefinition("REQUIRED", ItemDataTypes.dtString, "", "", "", _
                                    affects.AccountNumber, False, -1, False, False), _
          New DataItemFieldDefinition("KEYLIST", ItemDataTypes.dtString, "", "", "", _
                                    affects.AccountNumber, False, 12, False, False)}

    Private _keylist As IPSFNetDataItem

    ''' <summary>
    ''' Loads the data item for this object from the db
    ''' </summary>
    ''' <param name="index">The field to load</param>
    ''' <remarks>this method is called by the Value property get when
    ''' it senses that a value has not been set. If this property can load a value
    ''' from the DB and thence set the underlying value it should do so and call TheValueHasBeenSet()
    ''' If data cannot be obtained for the field then it should call TheValueCannotBeSet() on the ancestor</remarks>
    Protected Overrides Sub LoadData(ByVal index As Integer)

        ' New or unavailable items are never read from the database.
        If (Me.TheCurrentState <> DataStates.PSFDS_NEW) AndAlso (Me.TheCurrentState <> DataStates.PSFDS_UNAVAILABLE) Then

            If Not Me.KeyHasBeenSet Then

                ' cannot load without key values set
                Me.TheCurrentState = DataStates.PSFDS_NEW

            Else

                ' After a successful read, the key is rebuilt from the loaded data. An item first
                ' found by CODE or TITLE therefore ends up keyed by ID.
                Try

                    ' get the query order for the field being set
                    Dim qOrder As Integer = MyFieldDefinitions(index).Query

                    ' A query order of zero or less means the field belongs to the basic query. It
                    ' is re-read only if the state has not been tested yet.
                    If (qOrder <= 0) Then

                        ' hmm do we have a problem here ? This field should be in the table and should
                        ' be loaded in the basic query, therefore don't bother retrying
                        If (Me.TheStateHasBeenTested) Then

                            ' nope just quit
                            Exit Sub

                        Else

                            ' force a reload
                            qOrder = 1

                        End If

                    End If

                    ' Create our helper object and tell it not to put locks on the database
                    Using helper As New MelretixSqlHelper(Me.TheDatabase)

                        ' Add the SELECT command, and tell the helper that no locks are needed
                        helper.AddStatement()
                        helper.NoTableLocks = True

                        ' Specify the destination table
                        helper.AddTable("[D_NOMANALYSIS]")

                        ' Only want one row
                        helper.SetLimit(1)

                        ' Add the where() clause
                        helper.AddCompanyPredicate(Me.TheCompany)
                        ' The key is applied inside the company predicate, so a CODE or TITLE key
                        ' only matches this company's rows.
                        helper.AddStatementPredicate(Me.TheKey)

                        ' Populate the fields
                        Me.OnLoadData(qOrder, helper)

                    End Using

                    ' now make sure the loaded keys are consistent ( just in case )
                    Me.SetKeyFromData()

                Catch ex As Exception

                    CUtils.TraceException(ex)
                    ' A failed load leaves the item in the error state. The key is not rebuilt.
                    Me.TheCurrentState = DataStates.PSFDS_ERROR

                End Try

            End If

        End If

    End Sub

    ''' <summary>
    ''' Call to set the key of this item object from the internal data
    ''' </summary>
    Protected Overrides Sub SetKeyFromData()

        ' The key is chosen in the order ID, then CODE, then TITLE. A TITLE key can match several
        ' rows, and the one-row limit in LoadData keeps only the first.
        If Me.FieldHasValue(CInt(FieldIndices.ciId)) Then

            ' set key from item key
            Me.TheKey = "[ID]=" & CUtils.QuoteForSQL(Me.FieldValueAsString(CInt(FieldIndices.ciId)))

        ElseIf Me.FieldHasValue(FieldIndices.ciCode) Then

            ' set the key from code
            Me.TheKey = "[ANALYSISCODE]=" & CUtils.QuoteForSQL(Me.FieldValueAsString(CInt(FieldIndices.ciCode)))

        ElseIf Me.FieldHasValue(FieldIndices.ciTitle) Then

            ' set the key from title
            Me.TheKey = "[TITLE]=" & CUtils.QuoteForSQL(Me.FieldValueAsString(CInt(FieldIndices.ciTitle)))

        Else

            ' set invalid key
            Me.TheKey = String.Empty

        End If

    End Sub

    ''' <summary>
    ''' Monitoring is switched off before the keylist is freed, so no events from the released item
    ''' reach this one.
    ''' </summary>
    Private Sub PSFCI_NominalAnalysis_OnClearData(ByVal sender As Object, ByVal e As EventArgs) Handles Me.DataCleared

        ' no longer interested in events from child data containers
        Me.MonitorChildPropertyChanged(_keylist, False)

        ' clear any related data items/lists
        FreeObject(_keylist)

    End Sub

    ''' <summary>
    ''' The keylist only counts as modified if it has already been created.
    ''' </summary>
    Protected Overrides ReadOnly Property IsModified() As Boolean
        Get

            If MyBase.IsModified Then

                ' has the top level item been modified
                Return True

            ElseIf (_keylist IsNot Nothing AndAlso _keylist.Modified) Then

                ' keylist has been modified
                Return True

            End If

            Return False

        End Get
    End Property

    ''' <summary>
    ''' Will return the associated data item of that specified if it has one
    ''' This method should be overridden only for that data item types that have
    ''' one or more associated dataitems.
    ''' </summary>
    ''' <param name="typeOfData"></param>
    ''' <returns></returns>
    ''' <remarks>Associated data item relationships should be modelled on a one-to-zero-or-one
    ''' basis i.e. the associated data item should also be able to self-standing. The reason for
    ''' this is that the developer may 'create' a related data item type that is never initialised by
    ''' this object.</remarks>
    Protected Overrides Function AssocItem(ByVal typeOfData As DataTypes) As IPSFNetDataItem

        ' See if we have a request for an associated dataitem ?
        Select Case typeOfData

            Case DataTypes.PSFDT_KEYLIST

                ' The keylist item is built from the KEYLIST field and cached in _keylist until
                ' that field changes.
                Return MyBase.GetKeylistDataItem(_keylist, PSFCI_NominalAnalysis.FieldIndices.ciKeyList, True)

            Case Else

                ' get base object to deal with it
                Return MyBase.AssocItem(typeOfData)

        End Select

    End Function

    ''' <summary>
    ''' Will make sure we know what to do with a related data item if any of the fields in our
    ''' object has the equivalent value changed.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub _OnValueSet(ByVal sender As Object, ByVal e As ValueSetEventArgs) Handles Me.ValueSet

        ' just in case we change the value of the field and we already have a related data object
        ' then mark them all as 'gone STALE', when requested they will be reloaded
        Select Case CType(e.FieldIndex, FieldIndices)

            ' Setting KEYLIST drops the cached keylist, so the next AssocItem request builds it
            ' from the new value.
            Case FieldIndices.ciKeyList

                ' no longer interested in events from child data container
                Me.MonitorChildPropertyChanged(_keylist, False)
                FreeObject(_keylist)

        End Select

    End Sub

    Public Shared ReadOnly Property FieldCount() As Integer
        Get
            Return FieldIndices.FieldCount
        End Get
    End Property

    Private Shared ReadOnly Property FieldDefinitions() As DataItemFieldDefinition()
        Get
            Return PSFCI_NominalAnalysis.MyFieldDefinitions
        End Get
    End Property

    Public Shared Function GetFieldName(ByVal fieldIndex As Integer) As String
        ' An out-of-range index gives "??" instead of throwing.
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then Return "??"
        Return MyFieldDefinitions(fieldIndex).Field
    End Function

    Public Shared Function GetFieldIndex(ByVal fieldName As String) As Integer
        For i As Integer = 0 To FieldCount - 1
            ' The match ignores case. -1 means no field has that name.
            If String.Compare(MyFieldDefinitions(i).Field, fieldName, StringComparison.OrdinalIgnoreCase) = 0 Then Return i
        Next
        Return -1
    End Function

    Public Shared Function IsFieldReadOnly(ByVal fieldIndex As Integer) As Boolean
        ' An out-of-range index is reported as read-only.
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then Return True
        Return MyFieldDefinitions(fieldIndex).Readonly
    End Function

    Public Shared Function GetFieldType(ByVal fieldIndex As Integer) As ItemDataTypes
        If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then Return ItemDataTypes.dtString
        Return MyFieldDefinitions(fieldIndex).Type
    End Function

    Public Shared ReadOnly Property ItemDataType() As DataTypes
        Get
            Return DataTypes.PSFDT_NOMAN
        End Get
    End Property

End Class
