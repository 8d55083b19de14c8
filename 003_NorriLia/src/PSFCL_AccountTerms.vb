Option Explicit On
Option Strict On

Imports System.Security.Permissions
Imports NorriLia.MELRETIXNetSession

''' <summary>
''' .Net implementation of a PSFCL_AccountTerms List class to access values of account terms.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class PSFCL_AccountTerms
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
      Return GetType(PSFCI_AccountTerm)
    End Get
  End Property
#End Region

#Region "Private Methods"

  ''' <summary>
  ''' Loads account terms
  ''' </summary>
  ''' <remarks>
  ''' Before data is loaded, the internal data list collection is set to 
  ''' zero length.
  ''' </remarks>
  Protected Overrides Sub LoadData()
    ' Once loaded, the list is reused until its loaded mark is cleared.
    If ListHasBeenLoaded Then Return

    Try

      SetListSizeToZero()

      Using sql As New MelretixSqlHelper(TheDatabase)
        sql.AddStatement()
        sql.NoTableLocks = True
        ' A MaxSize of zero or less means no row limit.
        If MaxSize > 0 Then sql.SetLimit(MaxSize)

        sql.AddTable("[D_NAMETERMS]")
        ' These columns are read by position 0 to 4 below and in CreateListItem, so their order
        ' must match.
        sql.AddField("[ID],[LEDGER],[ACCOUNT],[PROFILE],[TERMS]")
        ' The company filter applies to every terms list, keyed or not.
        sql.AddCompanyPredicate(TheCompany)
        If KeyHasBeenSet Then sql.AddStatementPredicate(TheKey)
        If Not String.IsNullOrWhiteSpace(ListOrderSql) Then
          sql.AddOrder(ListOrderSql)
        Else
          sql.AddOrder("[LEDGER],[ACCOUNT],[PROFILE],[TERMS]")
        End If

        ' The precache columns follow the five base columns and are read as positions 5 to 13.
        If PreCache Then sql.AddField("[TITLE],[TERMTYPE],[TERMMONTHS],[TERMDAYS],[TERMRATE],[GRACEPERIOD]," _
          & "[WRITEOFFTYPE],[WRITEOFFVALUE],[DISCOUNT_NOMINAL]")

        Using nd As IPSFNetDal = MELRETIXNetDal.CreateInstance(TheSession.DbConnectionString)
          Using dr As IDalDataReader = nd.GetReader(sql)

            MarkListAsLoaded()

            ' put values into temp data item
            While dr.HasRows AndAlso dr.Read()
              Dim itm As DataListItem = AddNewItemToList()
              itm.KeyData(PSFCI_AccountTerm.FieldIndices.ciId) = dr.GetValue(0)
              itm.KeyData(PSFCI_AccountTerm.FieldIndices.ciLedger) = dr.GetValue(1)
              itm.KeyData(PSFCI_AccountTerm.FieldIndices.ciAccount) = dr.GetValue(2)
              itm.KeyData(PSFCI_AccountTerm.FieldIndices.ciProfile) = dr.GetValue(3)
              itm.KeyData(PSFCI_AccountTerm.FieldIndices.ciTerms) = dr.GetValue(4)

              If PreCache Then
                Dim itm2 As IPSFNetDataItem = LastItemInList()
                itm2.InitValue(PSFCI_AccountTerm.FieldIndices.ciTitle, dr.GetValue(5))
                itm2.InitValue(PSFCI_AccountTerm.FieldIndices.ciTermType, dr.GetValue(6))
                itm2.InitValue(PSFCI_AccountTerm.FieldIndices.ciTermMonths, dr.GetValue(7))
                itm2.InitValue(PSFCI_AccountTerm.FieldIndices.ciTermDays, dr.GetValue(8))
                itm2.InitValue(PSFCI_AccountTerm.FieldIndices.ciTermRate, dr.GetValue(9))
                itm2.InitValue(PSFCI_AccountTerm.FieldIndices.ciGracePeriod, dr.GetValue(10))
                itm2.InitValue(PSFCI_AccountTerm.FieldIndices.ciWriteoffType, dr.GetValue(11))
                itm2.InitValue(PSFCI_AccountTerm.FieldIndices.ciWriteoffValue, dr.GetValue(12))
                itm2.InitValue(PSFCI_AccountTerm.FieldIndices.ciDiscountNominal, dr.GetValue(13))
              End If
            End While
          End Using
        End Using
      End Using

    Catch ex As Exception
      ' Errors are traced and not rethrown, so the caller gets a short or empty list.
      TraceException(ex)    ' all error logging stuff should be isolated to this class
    End Try

    ' This runs after success, failure or no rows, so a failed load is not retried on the next
    ' call.
    MarkListAsLoaded()
  End Sub

  ''' <summary>
  ''' Creates an item derived from MELRETIXDataItemBase -  specialist items should override this to create their type
  ''' </summary>
  ''' <param name="index">the index of a list type to create. See each objects item numbers</param>
  ''' <returns></returns>
  Protected Overrides Function CreateListItem(index As Integer) As IPSFNetDataItem
    Dim item As IPSFNetDataItem = New PSFCI_AccountTerm
    ' Positions 0 to 4 match the five base columns selected in LoadData.
    InitialiseItemKeyField(item, PSFCI_AccountTerm.FieldIndices.ciId, index, 0)
    InitialiseItemKeyField(item, PSFCI_AccountTerm.FieldIndices.ciLedger, index, 1)
    InitialiseItemKeyField(item, PSFCI_AccountTerm.FieldIndices.ciAccount, index, 2)
    InitialiseItemKeyField(item, PSFCI_AccountTerm.FieldIndices.ciProfile, index, 3)
    InitialiseItemKeyField(item, PSFCI_AccountTerm.FieldIndices.ciTerms, index, 4)
    Return item
  End Function

#End Region

End Class
