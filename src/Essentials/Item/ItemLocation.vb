Namespace Essentials.Item
Public Class ItemLocation
    Inherits VelveTra.Base.BaseBusinessObject
    ''' <summary>
    ''' No table aliases or procedures are set, so only the two location methods below name a
    ''' procedure.
    ''' </summary>
    Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
        MyBase.New(tstrUserName, tstrConnectString)
    End Sub

    'Location loading / processing functions.
    ''' <summary>
    ''' Load a dataset with the list data.
    ''' </summary>
    ''' <returns>Dataset with table 'Locations' containing 3 columns - LocationID, Label, Depth (space characters).</returns>
    Public Function GetLocationList() As DataSet
        Dim objDatabase As VelveTra.Support.Database
        Dim objDataSet As DataSet
        objDatabase = New VelveTra.Support.Database("p_obj_essentials_locations_getlist", ConnectString, True)
        objDatabase.Add("@username", UserName)
        objDataSet = objDatabase.Execute(Support.Database.ResultType.DataSet, False, True)
        objDataSet.DataSetName = "EssentialsLocations"
        ' Only the first table is renamed, and only when the call returned at least one. An empty
        ' result comes back with no Locations table.
        If objDataSet.Tables.Count <> 0 Then
            objDataSet.Tables(0).TableName = "Locations"
        End If
        Return objDataSet
    End Function
    ''' <summary>
    ''' Update a full location list via the dataset.
    ''' </summary>
    ''' <param name="dsUpdates">Dataset with Locations table</param>
    Public Sub UpdateLocationList(ByVal dsUpdates As DataSet)
        Dim objDatabase As VelveTra.Support.Database
        objDatabase = New VelveTra.Support.Database("p_obj_essentials_locations_update", ConnectString, True)
        objDatabase.Add("@username", UserName)
        ' The whole dataset is sent as GetXml, so the Locations table name from GetLocationList
        ' becomes the element name the procedure receives. A differently named table produces
        ' different XML.
        objDatabase.Add("@xml", dsUpdates.GetXml)
        objDatabase.Execute(Support.Database.ResultType.Scalar, False, True)
    End Sub
End Class
End Namespace
