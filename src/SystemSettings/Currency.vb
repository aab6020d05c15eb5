' Configures the currency object with its table aliases and five CRUD procedure names, leaving
' import, export and delete by ID unset here, and adds a lookup by currency name.
Imports VelveTra.Base

Namespace SystemSettings
Public Class Currency
    Inherits BaseBusinessObject

    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)

        Me.TableAlias1 = "Currency"
        Me.TableAlias2 = "Currency_Meta"
        Me.TableAliasSearch = "Currency"

        Me.StoredProcInsert = "p_obj_Currency_insert"
        Me.StoredProcUpdate = "p_obj_Currency_update"
        Me.StoredProcDelete = "p_obj_Currency_delete"
        Me.StoredProcSearch = "p_obj_Currency_search"
        Me.StoredProcGetByID = "p_obj_Currency_getbyid"
    End Sub
    ''' <summary>
    ''' Returns the procedure's dataset as it arrives, with no tables or dataset renamed.
    ''' </summary>
    Public Function GetbyName(ByVal Name As String) As DataSet
        Dim lobjDB As New Support.Database("p_obj_currency_getbyname", Me.ConnectString, True)

        lobjDB.Add("@UserName", Me.UserName)
        lobjDB.Add("@Name", Name)

        Return CType(lobjDB.Execute(Support.Database.ResultType.DataSet, False, True), DataSet)
    End Function
End Class
End Namespace
