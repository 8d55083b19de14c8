''' <summary>
''' List of nominal analysis codes for the list's company, read from [D_NOMANALYSIS].
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class PSFCL_NominalAnalyses

    Inherits MELRETIXDataListBase


    Public Sub New()

        MyBase.New

    End Sub

    Private Shared ReadOnly Property TheItemType As Type
        Get
            Return GetType(PSFCI_NominalAnalysis)
        End Get
    End Property

    Protected Overrides Sub LoadData()

        ' Only load the data if we have not already done it
        If Not Me.ListHasBeenLoaded Then

            Try

                ' Reset our list to be empty
                Me.SetListSizeToZero()

                ' Create our helper object and tell it not to put locks on the database
                Using helper As New MelretixSqlHelper(Me.TheDatabase)

                    ' Add the SELECT command, and tell the helper that no locks are needed
                    helper.AddStatement()
                    helper.NoTableLocks = True

                    ' Add a row limit on the query if one has been specified
                    If (Me.MaxSize > 0) Then

                        helper.SetLimit(Me.MaxSize)

                    End If

                    ' Specify the destination table
                    helper.AddTable("[D_NOMANALYSIS]")

                    ' Add the fields to be loaded for every nominal analysis list item
                    ' These comprise all the key fields
                    helper.AddField("[ID],[ANALYSISCODE],[TITLE]")

                    ' Add the where() clause
                    helper.AddCompanyPredicate(Me.TheCompany)
                    ' The caller's key only narrows rows within the company predicate added above.
                    If Me.KeyHasBeenSet Then

                        helper.AddStatementPredicate(Me.TheKey)

                    End If

                    ' Now add the user defined sort order if it has been specified
                    If (Not String.IsNullOrWhiteSpace(Me.ListOrderSql)) Then

                        helper.AddOrder(Me.ListOrderSql)

                    Else

                        ' With no caller order, codes come back in ascending analysis code order.
                        helper.AddOrder("[ANALYSISCODE]")

                    End If

                    ' These six columns follow ID, ANALYSISCODE and TITLE, so they arrive at
                    ' reader positions 3 to 8 in exactly this order. The InitValue calls below
                    ' depend on that order.
                    If Me.PreCache Then

                        ' Add all other fields from table
                        helper.AddField("[POSFROM],[POSTO],[NAVIGATE],[PROTECTED]" _
                                        & ",[REQUIRED],[KEYLIST]")

                    End If

                    Using dal As IPSFNetDal = MELRETIXNetDal.CreateInstance(Me.TheSession.DbConnectionString)

                        Using dataReader As IDalDataReader = dal.GetReader(helper)

                            Me.MarkListAsLoaded()

                            Do While (dataReader.HasRows AndAlso dataReader.Read())

                                ' Create the next item in the list (list is empty)
                                With Me.AddNewItemToList()

                                    ' Add all of the key data into the item
                                    .KeyData(0) = dataReader.GetValue(0)

                                    .KeyData(1) = dataReader.GetValue(1)

                                    .KeyData(2) = dataReader.GetValue(2)

                                    If (Me.PreCache) Then

                                        With Me.LastItemInList()

                                            .InitValue(PSFCI_NominalAnalysis.FieldIndices.ciPosFrom, dataReader.GetValue(3))

                                            .InitValue(PSFCI_NominalAnalysis.FieldIndices.ciPosTo, dataReader.GetValue(4))

                                            .InitValue(PSFCI_NominalAnalysis.FieldIndices.ciNavigate, dataReader.GetValue(5))

                                            .InitValue(PSFCI_NominalAnalysis.FieldIndices.ciProtected, dataReader.GetValue(6))

                                            .InitValue(PSFCI_NominalAnalysis.FieldIndices.ciRequired, dataReader.GetValue(7))

                                            .InitValue(PSFCI_NominalAnalysis.FieldIndices.ciKeyList, dataReader.GetValue(8))

                                        End With

                                    End If

                                End With

                            Loop

                        End Using

                    End Using

                End Using

            Catch ex As Exception

                ' A failure is only traced. Items read before the error stay in the list, and the
                ' list is still marked as loaded.
                CUtils.TraceException(ex)

            End Try

            ' IMPORTANT : ensure that the list is marked as loaded, otherwise it will be
            '             reloaded every time you request the first item
            Me.MarkListAsLoaded()

        End If

    End Sub

    Protected Overrides Function CreateListItem(ByVal index As Integer) As IPSFNetDataItem

        Dim myItem As IPSFNetDataItem = New PSFCI_NominalAnalysis

        ' Set the key fields with the correct values
        MyBase.InitialiseItemKeyField(myItem, 0, index, 0)
        ' List columns 0 to 2 (ID, ANALYSISCODE, TITLE) feed item fields 0 to 2, matching the
        ' first three FieldIndices.
        MyBase.InitialiseItemKeyField(myItem, 1, index, 1)
        MyBase.InitialiseItemKeyField(myItem, 2, index, 2)

        Return myItem

    End Function

    ''' <summary>
    ''' New codes start with TITLE "UNKNOWN", zero positions and navigate value, and "N" for
    ''' PROTECTED and REQUIRED. CODE and KEYLIST are left unset.
    ''' </summary>
    Private Shared Sub PSFCL_NominalAnalyses_OnSetItemDefaults(ByVal sender As Object, ByVal e As SetItemDefaultsEventArgs) Handles Me.SetItemDefaults

        ' set defaults for an item taken from the analysis list
        With e.DataItem

            ' default the title
            .InitValue(PSFCI_NominalAnalysis.FieldIndices.ciTitle, "UNKNOWN")

            .InitValue(PSFCI_NominalAnalysis.FieldIndices.ciPosFrom, 0)

            .InitValue(PSFCI_NominalAnalysis.FieldIndices.ciPosTo, 0)

            .InitValue(PSFCI_NominalAnalysis.FieldIndices.ciNavigate, 0)

            .InitValue(PSFCI_NominalAnalysis.FieldIndices.ciProtected, "N")

            .InitValue(PSFCI_NominalAnalysis.FieldIndices.ciRequired, "N")

        End With

    End Sub

End Class
