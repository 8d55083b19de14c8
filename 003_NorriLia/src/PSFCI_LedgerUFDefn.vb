' Represents one row of M_LEDGERUSERFIELDS, which links a ledger ID to a user field ID and stores
' a position and a mandatory flag. The item is keyed by the pair of IDs and loads through a
' one-row query, following the same state rules as the ledger item. It caches the linked user
' field definition. That cache is freed whenever USERFIELDID changes or the data is cleared, so
' the next lookup reflects the current id.
Imports NorriLia.MELRETIXDataItemBase

''' <summary>MELRETIX Ledger User Field Master Data Item</summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class PSFCI_LedgerUFDefn
   Inherits MELRETIXDataItemBase

   ''' <summary>
   ''' Cached user field definition item, passed to GetUserfieldDefinitionDataItem by AssocItem.
   ''' </summary>
   Private m_UFD As IPSFNetDataItem

   <System.Runtime.InteropServices.ComVisible(False)>
   Public Enum FieldIndices
      ciLedgerId
      ciUserFieldId
      ciUserFieldPos
      ciMandatory
      FieldCount
   End Enum

   Friend Const MyType As DataTypes = DataTypes.PSFDT_LEDGERUFDEFN

   ''' <summary>
   ''' One entry per FieldIndices value, in enum order; the Field, Readonly, Type and Query members
   ''' of each entry are read by enum position.
   ''' </summary>
   Friend Shared MyFieldDefinitions() As DataItemFieldDefinition = _
      {
      New DataItemFieldDefinition("LEDGERID", ItemDataTypes.dtInteger, "LEDGER_ID", "LEDGER_ID", "LEDGER_ID", 0, True, 0, True, True), _
      New DataItemFieldDefinition("USERFIELDID", ItemDataTypes.dtInteger, "USERFIELD_ID", "USERFIELD_ID", "USERFIELD_ID", 0, True, 0, True, False), _
      New DataItemFieldDefinition("USERFIELDPOS", ItemDataTypes.dtInteger, "USERFIELD_POSITION", "USERFIELD_POSITION", "USERFIELD_POSITION", 1, False, 0, False, False), _
      New DataItemFieldDefinition("MANDATORY", ItemDataTypes.dtBoolean, "", "", "", 1, False, 0, False, False)
      }


   Public Shared ReadOnly Property FieldCount() As Integer
      Get
         Return FieldIndices.FieldCount
      End Get
   End Property

   Private Shared ReadOnly Property FieldDefinitions() As DataItemFieldDefinition()
      Get
         Return MyFieldDefinitions
      End Get
   End Property

   ''' <summary>
   ''' Returns "??" for any index outside 0 to 3.
   ''' </summary>
   Public Shared Function GetFieldName(ByVal fieldIndex As Integer) As String

      If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then
         Return "??"
      Else
         Return MyFieldDefinitions(fieldIndex).Field
      End If

   End Function

   ''' <summary>
   ''' Ordinal, case-insensitive match on Field names; returns -1 when no name matches.
   ''' </summary>
   Public Shared Function GetFieldIndex(ByVal fieldName As String) As Integer

      For i As Integer = 0 To FieldCount - 1
         If String.Compare(MyFieldDefinitions(i).Field, fieldName, StringComparison.OrdinalIgnoreCase) = 0 Then
            Return i
         End If
      Next

      Return -1

   End Function

   ''' <summary>
   ''' Out-of-range indices report True (read-only).
   ''' </summary>
   Public Shared Function IsFieldReadOnly(ByVal fieldIndex As Integer) As Boolean

      If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then
         Return True
      Else
         Return MyFieldDefinitions(fieldIndex).Readonly
      End If

   End Function

   Public Shared Function GetFieldType(ByVal fieldIndex As Integer) As ItemDataTypes

      If fieldIndex < 0 OrElse fieldIndex >= FieldCount Then
         Return ItemDataTypes.dtString
      Else
         Return MyFieldDefinitions(fieldIndex).Type
      End If

   End Function

   Public Shared ReadOnly Property ItemDataType() As DataTypes
      Get
         Return MyType
      End Get
   End Property

   Public Sub New()

      MyBase.New()

   End Sub

     Protected Overrides Sub LoadData(ByVal index As Integer)

         ' Items in the NEW or UNAVAILABLE state are skipped, and a missing key makes the item
         ' NEW. A Query value of 0 or less either ends the load, once the state has been tested,
         ' or becomes 1.
         If Not (TheCurrentState = DataStates.PSFDS_NEW OrElse TheCurrentState = DataStates.PSFDS_UNAVAILABLE) Then

             If Not KeyHasBeenSet Then
                 TheCurrentState = DataStates.PSFDS_NEW
             Else
                 Try

                     Dim index2 As Integer = MyFieldDefinitions(index).Query
                     If index2 <= 0 Then
                         If TheStateHasBeenTested Then
                             Exit Sub
                         Else
                             index2 = 1
                         End If
                     End If

                     ' Reads at most one row of M_LEDGERUSERFIELDS without table locks. Failures
                     ' are traced and set the ERROR state.
                     Using Sql As New MelretixSqlHelper(TheDatabase)
                         Sql.AddStatement()
                         Sql.NoTableLocks = True

                         Sql.AddTable("[M_LEDGERUSERFIELDS]")
                         Sql.SetLimit(1)
                         Sql.AddStatementPredicate(TheKey)

                         OnLoadData(index2, Sql)
                     End Using

                 Catch ex As Exception
                     CUtils.TraceException(ex)
                     TheCurrentState = DataStates.PSFDS_ERROR
                 End Try
             End If

         End If
     End Sub

   Protected Overrides Sub SetKeyFromData()

      ' Only LEDGERID is checked, yet the key always includes both IDs. For example, ledger 7 and
      ' user field 3 give [LEDGER_ID]=7 AND [USERFIELD_ID]=3.
      If FieldHasValue(FieldIndices.ciLedgerId) Then
         TheKey = String.Format("[LEDGER_ID]={0} AND [USERFIELD_ID]={1}", _
                           FieldValueAsInteger(FieldIndices.ciLedgerId), _
                           FieldValueAsInteger(FieldIndices.ciUserFieldId))
      Else
         TheKey = String.Empty
      End If

   End Sub


   Private Sub PSFCI_LedgerUFDefn_OnClearData(ByVal Sender As Object, ByVal e As System.EventArgs) Handles MyBase.DataCleared

      ' Clearing the data drops the cached definition along with the field values.
      FreeObject(m_UFD)

   End Sub

   Protected Overrides Function AssocItem(ByVal typeOfData As DataTypes) As IPSFNetDataItem
      Select Case typeOfData
      Case DataTypes.PSFDT_USERFIELDDEF
         ' The definition is looked up by USERFIELDID through the m_UFD cache.
         Return GetUserfieldDefinitionDataItem(m_UFD, FieldIndices.ciUserFieldId)
      Case Else
         Return MyBase.AssocItem(typeOfData)
      End Select

   End Function

   Private Sub _OnValueSet(ByVal sender As Object, ByVal e As ValueSetEventArgs) Handles MyBase.ValueSet

      Select Case CType(e.FieldIndex, FieldIndices)

         Case FieldIndices.ciUserFieldId
            ' A new USERFIELDID frees the cached definition, so AssocItem fetches the one for the
            ' new id.
            FreeObject(m_UFD)

      End Select

   End Sub

 End Class
