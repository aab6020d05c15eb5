' Configures the currency conversion object and adds a lookup of the rate between two currencies
' on a given date.
Imports VelveTra.Support
Imports VelveTra.Base

Namespace SystemSettings
Public Class CurrencyConversion
    Inherits BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)

        Me.TableAlias1 = "CurrencyConversion"
        Me.TableAlias2 = "CurrencyConversion_Meta"
        Me.TableAliasSearch = "CurrencyConversion"

        Me.StoredProcInsert = "p_obj_currencyconversion_insert"
        Me.StoredProcUpdate = "p_obj_currencyconversion_update"
        Me.StoredProcDelete = "p_obj_currencyconversion_delete"
        Me.StoredProcSearch = "p_obj_currencyconversion_search"
        Me.StoredProcGetByID = "p_obj_currencyconversion_getbyid"
    End Sub
    Public Overridable Function GetCurrencyRate(ByVal FromCurrencyID As Int32, ByVal ToCurrencyID As Int32, ByVal RateDate As DateTime) As Double
        Dim lobjDB As New Database("p_obj_currencyconversion_getcurrencyrate", Me.ConnectString, True)

        lobjDB.Add("username", Me.UserName)
        lobjDB.Add("FromCurrencyID", FromCurrencyID)
        lobjDB.Add("ToCurrencyID", ToCurrencyID)
        lobjDB.Add("Date", RateDate)

        Dim ds As DataSet = CType(lobjDB.Execute(Database.ResultType.DataSet, False, True), DataSet)

        ' No row for the currency pair and date yields 1, so converting with the result leaves an
        ' amount unchanged. A rate that is found, such as 0.85, is read from the first column of
        ' the first row, and turns 100 into 85.
        If ds.Tables(0).Rows.Count = 0 Then
            Return 1
        Else
            Return CDbl(ds.Tables(0).Rows(0).Item(0))
        End If
    End Function
End Class
End Namespace
