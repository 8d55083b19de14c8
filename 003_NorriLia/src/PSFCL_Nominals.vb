''' <summary>
''' Loads M_NOMINAL rows for the current company into a list of PSFCI_Nominal items, keeping ID,
''' nominal code and title per row. With PreCache, seven more columns are written straight into each
''' item. AddSecurityFilterToQuery narrows both LoadData and PreCountRows according to
''' SecurityFilter: ordinary users get parameterised role checks, and superusers get a NO_ACCESS
''' exclusion. CreateListItem turns the three stored slots into item fields, and the SetItemDefaults
''' handler gives new nominals their non-null starting values.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class PSFCL_Nominals
    Inherits MELRETIXDataListBase

    Private Shared ReadOnly Property TheItemType() As Type
        Get
            Return GetType(PSFCI_Nominal)
        End Get
    End Property

    ''' <summary>
    ''' Load the list from the database (in nominal order)
    ''' </summary>
    ''' <remarks>We assume 3 fields here. That is the ID, then Nominal and 
    ''' Title. If precache is set we also get Ledger and LedgerID. If not
    ''' then we'll get that data separately if required.</remarks>
    Protected Overrides Sub LoadData()
        If Not Me.ListHasBeenLoaded Then
            Try
                ' The list is emptied first, so a reload starts from no rows.
                Me.SetListSizeToZero()
                Using sqlHelper = New MelretixSqlHelper(Me.TheDatabase)
                    sqlHelper.AddStatement()
                    sqlHelper.NoTableLocks = True
                    If Me.MaxSize > 0 Then
                        sqlHelper.SetLimit(Me.MaxSize)
                    End If
                    sqlHelper.AddTable("[M_NOMINAL]")
                    sqlHelper.AddField("[M_NOMINAL].[ID],[NOMINAL],[TITLE]")
                    sqlHelper.AddCompanyPredicate(Me.TheCompany)
                    If Me.KeyHasBeenSet Then
                        sqlHelper.AddStatementPredicate(Me.TheKey)
                    End If
                    If Not String.IsNullOrWhiteSpace(Me.ListOrderSql) Then
                        sqlHelper.AddOrder(Me.ListOrderSql)
                    Else
                        sqlHelper.AddOrder("[M_NOMINAL].[NOMINAL]")
                    End If
                    ' The security filter only adds predicates and parameters, so the select-list
                    ' ordinals 0 to 9 read below are unaffected.
                    AddSecurityFilterToQuery(sqlHelper)
                    If Me.PreCache Then
                        ' These seven columns are read by ordinals 3 to 9 below, so their order
                        ' must match the InitValue calls.
                        sqlHelper.AddField("[LEDGER],[LEDGER_ID],[ACCESS],[INPUTALLOWED],[TYPE],[ROLE_VIEW],[USERFIELD_SET_ID]")
                    End If
                    Using theDal = MELRETIXNetDal.CreateInstance(Me.TheSession.DbConnectionString)
                        Using dataReader = theDal.GetReader(sqlHelper)
                            ' The list is flagged loaded before reading and again after the Try,
                            ' so a failed query still leaves it loaded and it is not queried
                            ' again.
                            Me.MarkListAsLoaded()
                            Do While dataReader.HasRows AndAlso dataReader.Read()
                                Dim newItem = Me.AddNewItemToList()
                                newItem(0) = dataReader.GetValue(0)
                                newItem(1) = dataReader.GetValue(1)
                                newItem(2) = dataReader.GetValue(2)
                                ' If pre-caching then load remaining fields
                                If Me.PreCache Then
                                    With Me.LastItemInList
                                        .InitValue(PSFCI_Nominal.FieldIndices.ciLedger, dataReader.GetValue(3))
                                        .InitValue(PSFCI_Nominal.FieldIndices.ciLedgerId, dataReader.GetValue(4))
                                        .InitValue(PSFCI_Nominal.FieldIndices.ciAccess, dataReader.GetValue(5))
                                        .InitValue(PSFCI_Nominal.FieldIndices.ciInputAllowed, dataReader.GetValue(6))
                                        .InitValue(PSFCI_Nominal.FieldIndices.ciType, dataReader.GetValue(7))
                                        .InitValue(PSFCI_Nominal.FieldIndices.ciRoleView, dataReader.GetValue(8))
                                        .InitValue(PSFCI_Nominal.FieldIndices.ciUserfieldSetId, dataReader.GetValue(9))
                                    End With
                                End If
                            Loop
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                TraceException(ex)
            End Try
            Me.MarkListAsLoaded()
        End If
    End Sub

    Private Sub AddSecurityFilterToQuery(ByVal sql As MelretixSqlHelper)
        ' isDeleting is true when nominal security is switched off for the session. The role
        ' checks are then skipped, although PostOnly still applies its access and input checks.
        Dim isDeleting = Not TheSession.IsSecurityEnabled(MELRETIXNetSession.SecurityEntity.Nominals)
        Select Case Me.SecurityFilter
            Case SecurityAccessFilter.ViewOnly
                If isDeleting Then Return
                ' Superusers see every nominal except those whose ROLE_VIEW equals the NO_ACCESS
                ' value, which is passed as a parameter; a NULL role always passes.
                If TheSession.IsSuperUser Then
                    sql.AddStatementPredicate("([M_NOMINAL].[ROLE_VIEW] IS NULL OR " &
                        String.Format("[M_NOMINAL].[ROLE_VIEW]<>{0}", sql.AddParameter("NO_ACCESS")) &
                        ")")
                Else
                    ' Other users are filtered by AddStatementRolePredicate using the session. It
                    ' gets a template with a {0} role slot and a second form that keeps only rows
                    ' with no role set.
                    sql.AddStatementRolePredicate(TheSession, "([M_NOMINAL].[ROLE_VIEW] IS NULL OR [M_NOMINAL].[ROLE_VIEW] IN ({0}))",
                                                  "[M_NOMINAL].[ROLE_VIEW] IS NULL")
                End If
            Case SecurityAccessFilter.ViewAndModifyOnly
                If isDeleting Then Return
                If TheSession.IsSuperUser Then
                    sql.AddStatementPredicate("([M_NOMINAL].[ROLE_VIEW] IS NULL OR " &
                        String.Format("[M_NOMINAL].[ROLE_VIEW]<>{0}", sql.AddParameter("NO_ACCESS")) &
                        ")")
                    ' A second predicate is added, so a row must pass both the view and the modify
                    ' role checks.
                    sql.AddStatementPredicate("([M_NOMINAL].[ROLE_MODIFY] IS NULL OR " &
                        String.Format("[M_NOMINAL].[ROLE_MODIFY]<>{0}", sql.AddParameter("NO_ACCESS")) &
                        ")")
                Else
                    sql.AddStatementRolePredicate(TheSession, "([M_NOMINAL].[ROLE_VIEW] IS NULL OR [M_NOMINAL].[ROLE_VIEW] IN ({0})) " &
                                                  "AND ([M_NOMINAL].[ROLE_MODIFY] IS NULL OR [M_NOMINAL].[ROLE_MODIFY] IN ({0}))",
                                                  "[M_NOMINAL].[ROLE_VIEW] IS NULL AND [M_NOMINAL].[ROLE_MODIFY] IS NULL")
                End If
            Case SecurityAccessFilter.PostOnly
                ' The access level and INPUTALLOWED equal to Y are added before the isDeleting
                ' test, so they apply even with nominal security off.
                sql.AddAccessPredicate(TheSession.GroupAccessLevel, "[M_NOMINAL]")
                sql.AddStatementPredicate(String.Format("[M_NOMINAL].[INPUTALLOWED]={0}",
                                                        sql.AddParameter("Y")))
                If isDeleting Then Return
                If TheSession.IsSuperUser Then
                    sql.AddStatementPredicate("([M_NOMINAL].[ROLE_POST] IS NULL OR " &
                                              String.Format("[M_NOMINAL].[ROLE_POST]<>{0}", sql.AddParameter("NO_ACCESS")) &
                                              ")")
                Else
                    sql.AddStatementRolePredicate(TheSession, "([M_NOMINAL].[ROLE_POST] IS NULL OR [M_NOMINAL].[ROLE_POST] IN ({0}))",
                                                  "[M_NOMINAL].[ROLE_POST] IS NULL")
                End If
            ' ShowAll adds no predicate; any value not listed throws, so a new SecurityFilter
            ' value must be handled here.
            Case SecurityAccessFilter.ShowAll
            Case Else
                Throw New ArgumentOutOfRangeException("SecurityFilter")
        End Select

    End Sub

    Protected Overrides Function CreateListItem(ByVal index As Integer) As IPSFNetDataItem
        Dim newItem As IPSFNetDataItem = New PSFCI_Nominal
        ' Slots 0 to 2, as filled by LoadData, map to ID, nominal and title.
        InitialiseItemKeyField(newItem, PSFCI_Nominal.FieldIndices.ciId, index, 0)
        InitialiseItemKeyField(newItem, PSFCI_Nominal.FieldIndices.ciNominal, index, 1)
        InitialiseItemKeyField(newItem, PSFCI_Nominal.FieldIndices.ciTitle, index, 2)
        Return newItem
    End Function

    Protected Overrides Function PreCountRows() As Integer
        Try
            Using thisHelper = New MelretixSqlHelper(TheDatabase)
                thisHelper.AddStatement()
                thisHelper.NoTableLocks = True
                thisHelper.AddTable("[M_NOMINAL]")
                ' Counts rows with the company, key and security filters that LoadData uses. The
                ' group access predicate is added for every filter, and MaxSize is ignored.
                thisHelper.AddField("COUNT(*)")
                thisHelper.AddCompanyPredicate(TheCompany)
                thisHelper.AddAccessPredicate(TheSession.GroupAccessLevel, "[M_NOMINAL]")
                AddSecurityFilterToQuery(thisHelper)
                If KeyHasBeenSet Then
                    thisHelper.AddStatementPredicate(TheKey)
                End If
                Return QueryDataItemInteger(thisHelper, 0)
            End Using
        Catch ex As Exception
            TraceException(ex)
        End Try
        ' Any failure is traced and reported as zero rows.
        Return 0
    End Function

    ''' <summary>
    ''' Shared handler for the list's SetItemDefaults event, so it works only on the item passed in
    ''' the event arguments.
    ''' </summary>
    Private Shared Sub PSFCL_Nominals_OnSetItemDefaults(ByVal sender As Object, ByVal e As NorriLia.SetItemDefaultsEventArgs) Handles Me.SetItemDefaults
        ' Need to set any non-null default values here
        With e.DataItem
            ' New nominals get access level 3, input allowed, type "T", allocation 0, detail
            ' status "N", no user value, no external allocation and profile "Manual".
            .InitValue(PSFCI_Nominal.FieldIndices.ciAccess, 3)
            .InitValue(PSFCI_Nominal.FieldIndices.ciInputAllowed, "Y")
            .InitValue(PSFCI_Nominal.FieldIndices.ciType, "T")
            .InitValue(PSFCI_Nominal.FieldIndices.ciAllocation, 0)
            .InitValue(PSFCI_Nominal.FieldIndices.ciDetailStatus, "N")
            .InitValue(PSFCI_Nominal.FieldIndices.ciShowUserValue, "N")
            .InitValue(PSFCI_Nominal.FieldIndices.ciExternalAlloc, "N")
            .InitValue(PSFCI_Nominal.FieldIndices.ciProfile, "Manual")
        End With
    End Sub
End Class
