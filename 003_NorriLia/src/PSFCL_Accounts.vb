Option Explicit On
Option Strict On

Imports System.Security.Permissions
Imports NorriLia.MELRETIXNetSession

''' <summary>
''' .Net implementation of a PSFCL_Accounts List class to access values of accounts.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class PSFCL_Accounts
  Inherits MELRETIXDataListBase


#Region "Constructor"

  ''' <summary>
  ''' Default constructor
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub New()
  End Sub

#End Region

#Region "Private Properties"
  ''' <summary>
  ''' The type of item held in this list
  ''' </summary>
  ''' <value>as above</value>
  ''' <remarks></remarks>
  Private Shared ReadOnly Property TheItemType As Type
    Get
      Return GetType(PSFCI_Account)
    End Get
  End Property
#End Region

#Region "Private Methods"

  ''' <summary>
  ''' Loads accounts
  ''' </summary>
  ''' <remarks>
  ''' Before data is loaded, the internal data list collection is set to 
  ''' zero length.
  ''' </remarks>
  Protected Overrides Sub LoadData()
    ' Once the list is marked as loaded it is reused, so later calls make no new query until
    ' that mark is cleared.
    If ListHasBeenLoaded Then Return

    Try

      ' The list is emptied before querying so rows from an earlier load are never mixed with
      ' the new result.
      SetListSizeToZero()

      Using sql As New MelretixSqlHelper(TheDatabase)

        sql.AddStatement()
        sql.NoTableLocks = True
        ' A MaxSize of zero or less means no row limit.
        If MaxSize > 0 Then sql.SetLimit(MaxSize)

        sql.AddTable("[M_ACCOUNT]")
        ' These five columns are read by position 0 to 4 in the reader loop and in
        ' CreateListItem, so their order here must match both.
        sql.AddField("[M_ACCOUNT].[ID]," &
            "[M_ACCOUNT].[LEDGER]," &
            "[M_ACCOUNT].[ACCOUNT]," &
            "[M_ACCOUNT].[TITLE]," &
            "[M_ACCOUNT].[ROLE_VIEW]")

        ' Without a key, every account that passes the security filter is returned.
        If KeyHasBeenSet Then sql.AddStatementPredicate(TheKey)

        If Not String.IsNullOrWhiteSpace(ListOrderSql) Then
          sql.AddOrder(ListOrderSql)
        Else
          ' When the caller gives no order, accounts come back by ledger and then by account
          ' code.
          sql.AddOrder("[M_ACCOUNT].[LEDGER],[M_ACCOUNT].[ACCOUNT]")
        End If

        ' Security Filter to query
        AddSecurityFilterToQuery(sql)

        If PreCache Then
          ' The precache columns come after the five base columns and are read as positions 5 to
          ' 12, so any new column must go after them.
          sql.AddField("[M_ACCOUNT].[LEDGER_ID]," &
              "[M_ACCOUNT].[TYPE]," &
              "[M_ACCOUNT].[ALLOCATION]," &
              "[M_ACCOUNT].[DETAILSTATUS]," &
              "[M_ACCOUNT].[EXTERNALALLOC]," &
              "[M_ACCOUNT].[CURRENCY]," &
              "[M_ACCOUNT].[ACCESS]," &
              "[M_ACCOUNT].[INPUTALLOWED]")
        End If

        Using nd As IPSFNetDal = MELRETIXNetDal.CreateInstance(TheSession.DbConnectionString)
          Using dr As IDalDataReader = nd.GetReader(sql)

            MarkListAsLoaded()

            ' put values into temp data item
            While dr.HasRows AndAlso dr.Read()
              ' Each key field is stored by position: reader column n fills the same index that
              ' CreateListItem reads back.
              Dim itm As DataListItem = AddNewItemToList()
              itm.KeyData(PSFCI_Account.FieldIndices.ciId) = dr.GetValue(0)
              itm.KeyData(PSFCI_Account.FieldIndices.ciLedger) = dr.GetValue(1)
              itm.KeyData(PSFCI_Account.FieldIndices.ciAccount) = dr.GetValue(2)
              itm.KeyData(3) = dr.GetValue(3)
              itm.KeyData(4) = dr.GetValue(4)

              If PreCache Then
                ' Precached values are set with InitValue on the item just added, not through
                ' the list item's key slots.
                Dim itm2 As IPSFNetDataItem = LastItemInList()
                itm2.InitValue(PSFCI_Account.FieldIndices.ciLedgerId, dr.GetValue(5))
                itm2.InitValue(PSFCI_Account.FieldIndices.ciType, dr.GetValue(6))
                itm2.InitValue(PSFCI_Account.FieldIndices.ciAllocation, dr.GetValue(7))
                itm2.InitValue(PSFCI_Account.FieldIndices.ciDetailStatus, dr.GetValue(8))
                itm2.InitValue(PSFCI_Account.FieldIndices.ciExternalAlloc, dr.GetValue(9))
                itm2.InitValue(PSFCI_Account.FieldIndices.ciCurrency, dr.GetValue(10))
                itm2.InitValue(PSFCI_Account.FieldIndices.ciAccess, dr.GetValue(11))
                itm2.InitValue(PSFCI_Account.FieldIndices.ciInputAllowed, dr.GetValue(12))
              End If
            End While
          End Using
        End Using
      End Using

    Catch ex As Exception
      ' Errors are traced and not rethrown, so the caller gets a short or empty list.
      TraceException(ex)    ' all error logging stuff should be isolated to this class
    End Try

    ' This runs whether the query succeeded, failed or returned no rows, so the list stays
    ' marked and the next call returns at the first check.
    MarkListAsLoaded()
  End Sub

  ''' <summary>
  ''' Adds Security Filter to the sql command
  ''' </summary>
  ''' <param name="sql">Sql command to which the filters will be added</param>
  ''' <remarks>Initialises a query to return list of Accounts that is set in the SecurityFilter</remarks>
  Private Sub AddSecurityFilterToQuery(sql As MelretixSqlHelper)

    Dim LedgerEnabled As Boolean = TheSession.IsSecurityEnabled(SecurityEntity.Ledgers)
    Dim AccountEnabled As Boolean = TheSession.IsSecurityEnabled(SecurityEntity.Accounts)

    ' ShowAll adds no predicate, and any other unlisted filter value throws.
    Select Case SecurityFilter

      Case SecurityAccessFilter.ViewOnly
        If AccountEnabled Then

          If TheSession.IsSuperUser Then
            ' For super users a NULL role means unrestricted, and only accounts whose role is
            ' NO_ACCESS are hidden.
            sql.AddStatementPredicate("([M_ACCOUNT].[ROLE_VIEW] IS NULL OR [M_ACCOUNT].[ROLE_VIEW]<>" & sql.AddParameter("NO_ACCESS") & ")")
          Else
            'List of users Accounts and also the ones who dont have roles set
            sql.AddStatementRolePredicate(TheSession, "([M_ACCOUNT].[ROLE_VIEW] IS NULL OR [M_ACCOUNT].[ROLE_VIEW] IN ({0}))", "[M_ACCOUNT].[ROLE_VIEW] IS NULL")
          End If

        End If

        'Put any Security Risks in the if statement
        If LedgerEnabled AndAlso TheSession.IsSuperUser Then      ' non-super users have the ledger role baked in to the query
          ' The ledger join is added only for super users, and it hides accounts whose ledger
          ' denies account viewing.
          sql.AddJoin(MelretixSqlHelper.JoinType.Inner, "[M_LEDGER]", "[M_LEDGER]")
          sql.AddJoinPredicate("[M_ACCOUNT].[LEDGER_ID]=[M_LEDGER].[ID]")
          sql.AddStatementPredicate("([M_LEDGER].[ROLE_VIEW_ACCOUNT] IS NULL OR [M_LEDGER].[ROLE_VIEW_ACCOUNT]<>" & sql.AddParameter("NO_ACCESS") & ")")
        End If

      Case SecurityAccessFilter.ViewAndModifyOnly
        If AccountEnabled Then

          If TheSession.IsSuperUser Then
            sql.AddStatementPredicate("([M_ACCOUNT].[ROLE_VIEW] IS NULL OR [M_ACCOUNT].[ROLE_VIEW]<>" & sql.AddParameter("NO_ACCESS") & ")")
            ' Both view and modify predicates are added, so an account must pass each one to be
            ' listed.
            sql.AddStatementPredicate("([M_ACCOUNT].[ROLE_MODIFY] IS NULL OR [M_ACCOUNT].[ROLE_MODIFY]<>" & sql.AddParameter("NO_ACCESS") & ")")
          Else
            'List of users Accounts and also the ones who dont have roles set
            sql.AddStatementRolePredicate(TheSession, "([M_ACCOUNT].[ROLE_VIEW] IS NULL OR [M_ACCOUNT].[ROLE_VIEW] IN ({0}))", "[M_ACCOUNT].[ROLE_VIEW] IS NULL")
            sql.AddStatementRolePredicate(TheSession, "([M_ACCOUNT].[ROLE_MODIFY] IS NULL OR [M_ACCOUNT].[ROLE_MODIFY] IN ({0}))", "[M_ACCOUNT].[ROLE_MODIFY] IS NULL")
          End If

        End If

        'Put any Security Risks in the if statement
        If LedgerEnabled AndAlso TheSession.IsSuperUser Then      ' non-super users have the ledger role baked in to the query
          sql.AddJoin(MelretixSqlHelper.JoinType.Inner, "[M_LEDGER]", "[M_LEDGER]")
          sql.AddJoinPredicate("[M_ACCOUNT].[LEDGER_ID]=[M_LEDGER].[ID]")
          sql.AddStatementPredicate("([M_LEDGER].[ROLE_VIEW_ACCOUNT] IS NULL OR [M_LEDGER].[ROLE_VIEW_ACCOUNT]<>" & sql.AddParameter("NO_ACCESS") & ")")
          sql.AddStatementPredicate("([M_LEDGER].[ROLE_MODIFY_ACCOUNT] IS NULL OR [M_LEDGER].[ROLE_MODIFY_ACCOUNT]<>" & sql.AddParameter("NO_ACCESS") & ")")
        End If

      Case SecurityAccessFilter.PostOnly
        ' Check the access istuff and the postalowed stuff
        sql.AddAccessPredicate(TheSession.GroupAccessLevel, "[M_ACCOUNT]")
        ' Only accounts with INPUTALLOWED = 'Y' can be posted to, whether or not account
        ' security is enabled.
        sql.AddStatementPredicate(String.Format("[M_ACCOUNT].[INPUTALLOWED]={0}", sql.AddParameter("Y")))

        If AccountEnabled Then

          If TheSession.IsSuperUser Then
            sql.AddStatementPredicate("([M_ACCOUNT].[ROLE_POST] IS NULL OR [M_ACCOUNT].[ROLE_POST]<>" & sql.AddParameter("NO_ACCESS") & ")")
          Else
            sql.AddStatementRolePredicate(TheSession, "([M_ACCOUNT].[ROLE_POST] IS NULL OR [M_ACCOUNT].[ROLE_POST] IN ({0}))", "[M_ACCOUNT].[ROLE_POST] IS NULL")
          End If

        End If

        'Put any Security Risks in the if statement
        sql.AddJoin(MelretixSqlHelper.JoinType.Inner, "[M_LEDGER]", "[M_LEDGER]")
        ' For posting, the ledger join is always made, because the ledger must also allow input
        ' even when ledger security is off.
        sql.AddJoinPredicate("[M_ACCOUNT].[LEDGER_ID]=[M_LEDGER].[ID]")
        sql.AddStatementPredicate(String.Format("[M_LEDGER].[INPUTALLOWED]={0}", sql.AddParameter("Y")))
        If LedgerEnabled Then
          If TheSession.IsSuperUser Then
            sql.AddStatementPredicate("([M_LEDGER].[ROLE_POST] IS NULL OR [M_LEDGER].[ROLE_POST]<>" & sql.AddParameter("NO_ACCESS") & ")")
          Else
            sql.AddStatementRolePredicate(TheSession, "([M_LEDGER].[ROLE_POST] IS NULL OR [M_LEDGER].[ROLE_POST] IN ({0}))", "[M_LEDGER].[ROLE_POST] IS NULL")
          End If
        End If

      Case SecurityAccessFilter.ShowAll
        ' Dont worry about this

      Case Else
        Throw New ArgumentOutOfRangeException("SecurityFilter")
    End Select

  End Sub

  ''' <summary>
  ''' Creates an item derived from MELRETIXDataItemBase -  specialist items should override this to create their type
  ''' </summary>
  ''' <param name="index">the index of a list type to create. See each objects item numbers</param>
  ''' <returns></returns>
  Protected Overrides Function CreateListItem(index As Integer) As IPSFNetDataItem
    ' Positions 0 to 4 match the five base columns read in LoadData.
    Dim item As IPSFNetDataItem = New PSFCI_Account
    InitialiseItemKeyField(item, PSFCI_Account.FieldIndices.ciId, index, 0)
    InitialiseItemKeyField(item, PSFCI_Account.FieldIndices.ciLedger, index, 1)
    InitialiseItemKeyField(item, PSFCI_Account.FieldIndices.ciAccount, index, 2)
    InitialiseItemKeyField(item, PSFCI_Account.FieldIndices.ciTitle, index, 3)
    InitialiseItemKeyField(item, PSFCI_Account.FieldIndices.ciRoleView, index, 4)
    Return item
  End Function

  ''' <summary>
  '''  Some default populating for a given item this is not a new list - see note!
  ''' </summary>
  ''' <param name="sender"></param>
  ''' <param name="e"></param>
  ''' <remarks>This is not a new list 'permanently' nothing can be posted against it.
  ''' Hence the default for this item is NOT new (3)
  ''' </remarks>
  Private Shared Sub PSFCL_Accounts_OnSetItemDefaults(ByVal sender As Object, e As SetItemDefaultsEventArgs) Handles Me.SetItemDefaults
    ' Some defaults
    With e.DataItem
      .InitValue(PSFCI_Account.FieldIndices.ciAccess, 3)    ' not a new list
      .InitValue(PSFCI_Account.FieldIndices.ciAccess, 3)    ' not a new list
      .InitValue(PSFCI_Account.FieldIndices.ciInputAllowed, "Y")  ' postable
      .InitValue(PSFCI_Account.FieldIndices.ciDetailStatus, "N")
      .InitValue(PSFCI_Account.FieldIndices.ciExternalAlloc, "N")   ' not an external account
    End With
  End Sub


#End Region

End Class
