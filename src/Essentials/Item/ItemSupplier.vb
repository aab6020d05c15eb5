' Wraps a group of stored procedures that exchange item-supplier data with the database for one
' session, identified by a session GUID. Each method builds a single Database call with that GUID,
' and sometimes the user name, then runs it. The read methods rename the returned DataSet and its
' first table so callers can address them by name. The Items and Suppliers parameters are sent as
' their XML text, so a DataSet returned by one read, possibly edited, can be passed to a later
' call. The update and clean-up calls discard their scalar results.
Imports System.Xml

Namespace Essentials.Item

    Public Class ItemSupplier
        Inherits VelveTra.Base.BaseBusinessObject

#Region " Public Methods "

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)
        End Sub

        ''' <summary>
        ''' Only this read and UpdateItemSuppliers pass the user name along with the session GUID.
        ''' The result is named EssentialsItemSuppliers, and its first table is named Items when one
        ''' exists.
        ''' </summary>
        Public Function GetItemList(ByVal SessionGUID As String) As DataSet

            Dim objDB As New VelveTra.Support.Database("p_obj_essentials_itemsuppliers_getlist", ConnectString, True)
            objDB.Add("@username", UserName)
            objDB.Add("@SessionGUID", SessionGUID)
            Dim ds As DataSet = DirectCast(objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)
            ds.DataSetName = "EssentialsItemSuppliers"
            ' This guard means a result with no tables is returned as it is, instead of throwing
            ' on Tables(0).
            If ds.Tables.Count <> 0 Then
                ds.Tables(0).TableName = "Items"
            End If

            Return ds

        End Function

        ''' <summary>
        ''' Sends the whole Items DataSet as XML, including every table it holds, and renames the
        ''' first returned table Suppliers. If Items is Nothing, the call throws before the database
        ''' is reached.
        ''' </summary>
        Public Function GetSupplierList(ByVal SessionGUID As String, ByVal Items As DataSet) As DataSet

            Dim objDB As New VelveTra.Support.Database("p_obj_essentials_itemsuppliers_getsuppliers", ConnectString, True)
            objDB.Add("@SessionGUID", SessionGUID)
            objDB.Add("@xml", Items.GetXml)
            Dim ds As DataSet = DirectCast(objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)
            ds.DataSetName = "EssentialsItemSuppliers"
            If ds.Tables.Count <> 0 Then
                ds.Tables(0).TableName = "Suppliers"
            End If

            Return ds

        End Function

        ''' <summary>
        ''' Writes the Items XML back for the session. The scalar result is discarded, so nothing
        ''' reports success to the caller.
        ''' </summary>
        Public Sub UpdateSuppliers(ByVal SessionGUID As String, ByVal Items As DataSet)

            Dim objDB As New VelveTra.Support.Database("p_obj_essentials_itemsuppliers_updatesuppliers", ConnectString, True)
            objDB.Add("@SessionGUID", SessionGUID)
            objDB.Add("@xml", Items.GetXml)
            objDB.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)

        End Sub

        ''' <summary>
        ''' Works the same way as GetSupplierList, but takes a Suppliers DataSet and names the first
        ''' returned table Lengths.
        ''' </summary>
        Public Function GetLengthsList(ByVal SessionGUID As String, ByVal Suppliers As DataSet) As DataSet

            Dim objDB As New VelveTra.Support.Database("p_obj_essentials_itemsuppliers_getlengths", ConnectString, True)
            objDB.Add("@SessionGUID", SessionGUID)
            objDB.Add("@xml", Suppliers.GetXml)
            Dim ds As DataSet = DirectCast(objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)
            ds.DataSetName = "EssentialsItemSuppliers"
            If ds.Tables.Count <> 0 Then
                ds.Tables(0).TableName = "Lengths"
            End If

            Return ds

        End Function

        Public Sub UpdateLengths(ByVal SessionGUID As String, ByVal Suppliers As DataSet)

            Dim objDB As New VelveTra.Support.Database("p_obj_essentials_itemsuppliers_updatelengths", ConnectString, True)
            objDB.Add("@SessionGUID", SessionGUID)
            objDB.Add("@xml", Suppliers.GetXml)
            objDB.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)

        End Sub

        ''' <summary>
        ''' Carries no row data of its own, only the user name and the session GUID.
        ''' </summary>
        Public Sub UpdateItemSuppliers(ByVal SessionGUID As String)

            Dim objDB As New VelveTra.Support.Database("p_obj_essentials_itemsuppliers_update", ConnectString, True)
            objDB.Add("@username", UserName)
            objDB.Add("@SessionGUID", SessionGUID)
            objDB.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)

        End Sub

        ''' <summary>
        ''' Passes only the session GUID, with no user name, so it must be given the same GUID used
        ''' by the other calls for it to act on that session.
        ''' </summary>
        Public Sub CleanUpWorkArea(ByVal SessionGUID As String)

            Dim objDB As New VelveTra.Support.Database("p_obj_essentials_itemsuppliers_cleanup", ConnectString, True)
            objDB.Add("@SessionGUID", SessionGUID)
            objDB.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)

        End Sub

#End Region

    End Class

End Namespace
