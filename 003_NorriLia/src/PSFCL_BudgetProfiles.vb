' Lists budget profiles from M_BUDPROFILE, reading only the profile code unless PreCache is set,
' in which case the title and entry mode are filled in too. CreateListItem builds items from the
' stored code, and new items get entry mode W by default.
Imports NorriLiaPrivate

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class PSFCL_BudgetProfiles
    Inherits MELRETIXDataListBase

#Region "Declarations"


    Private Shared ReadOnly Property TheItemType() As System.Type
        Get
            Return GetType(PSFCI_BudgetProfile)
        End Get
    End Property

#End Region

#Region "Object initialisation"
    Public Sub New()
    End Sub


#End Region


#Region "Data Handling Functions"
    Protected Overrides Sub LoadData()

        If ListHasBeenLoaded Then Exit Sub

        Try

            SetListSizeToZero()

            Using SqlBuilder As New MelretixSqlHelper(TheDatabase)
                SqlBuilder.AddStatement()

                SqlBuilder.NoTableLocks = True
                ' A MaxSize of 0 or less means no row limit, and without a key every profile is
                ' listed.
                If MaxSize > 0 Then SqlBuilder.SetLimit(MaxSize)

                SqlBuilder.AddTable("[M_BUDPROFILE]")
                SqlBuilder.AddField("[PROFILE]")

                If KeyHasBeenSet Then SqlBuilder.AddStatementPredicate(TheKey)

                ' An order supplied by the caller wins; otherwise profiles are sorted by code.
                If Not String.IsNullOrWhiteSpace(ListOrderSql) Then
                    SqlBuilder.AddOrder(ListOrderSql)
                Else
                    SqlBuilder.AddOrder("[PROFILE]")
                End If

                If PreCache Then
                    ' Added after PROFILE, so cursor positions 1 and 2 equal the ciTitle and
                    ' ciEntryMode field indices used for reading below.
                    SqlBuilder.AddField("[TITLE],[ENTRYMODE]")
                End If

                Using TheMELRETIXDal As IPSFNetDal = MELRETIXNetDal.CreateInstance(TheSession.DbConnectionString)
                    Using TheCursor = TheMELRETIXDal.GetReader(SqlBuilder)

                        MarkListAsLoaded()

                        Do While TheCursor.HasRows AndAlso TheCursor.Read()
                            ' Column 0 is the profile code, stored as the item's first key value.
                            AddNewItemToList()(0) = TheCursor.GetValue(0)

                            If PreCache Then
                                With LastItemInList()
                                    .InitValue(PSFCI_BudgetProfile.FieldIndices.ciTitle, TheCursor.GetValue(PSFCI_BudgetProfile.FieldIndices.ciTitle))
                                    .InitValue(PSFCI_BudgetProfile.FieldIndices.ciEntryMode, TheCursor.GetValue(PSFCI_BudgetProfile.FieldIndices.ciEntryMode))
                                End With
                            End If
                        Loop
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' Errors are only traced; the list is still marked loaded, so it keeps whatever rows
            ' were read before the failure and is not reloaded.
            CUtils.TraceException(ex)
        End Try

        MarkListAsLoaded()

    End Sub

    Protected Overrides Function CreateListItem(ByVal index As Integer) As IPSFNetDataItem
        Dim newItem As IPSFNetDataItem

        newItem = New PSFCI_BudgetProfile
        InitialiseItemKeyField(newItem, 0, index, 0)
        Return newItem

    End Function

    ''' <summary>
    ''' Every new profile added to this list starts in entry mode W.
    ''' </summary>
    Private Shared Sub PSFCL_BudgetProfiles_OnSetItemDefaults(ByVal sender As Object, ByVal e As NorriLia.SetItemDefaultsEventArgs) Handles Me.SetItemDefaults
        e.DataItem.InitValue(PSFCI_BudgetProfile.FieldIndices.ciEntryMode, "W")
    End Sub


#End Region

End Class
