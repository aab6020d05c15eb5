' Reads and writes process and workstation setup data for the current user through two stored
' procedures. GetProcesses returns a DataSet whose tables are named by position. UpdateProcesses
' sends a DataSet back as XML, so edited data keeps those names when it is posted.
Namespace Essentials.Production

    Public Class ProcessWorkStation
        Inherits VelveTra.Base.BaseBusinessObject

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)
        End Sub

        Public Function GetProcesses() As DataSet

            Dim objDB As New VelveTra.Support.Database("p_obj_essentials_processworkstation_getlist", ConnectString, True)
            objDB.Add("@username", UserName)
            Dim ds As DataSet = DirectCast(objDB.Execute(VelveTra.Support.Database.ResultType.DataSet, False, True), DataSet)
            ds.DataSetName = "EssentialsProcessWorkstations"
            ' Tables are named by position: ProductionTemplates, MarkItemProcesses, MarkProcesses,
            ' then ProcessCAM. If the procedure returns its result sets in a different order, they
            ' will be mislabelled.
            If ds.Tables.Count <> 0 Then
                ds.Tables(0).TableName = "ProductionTemplates"
                ds.Tables(1).TableName = "MarkItemProcesses"
                ds.Tables(2).TableName = "MarkProcesses"
                ds.Tables(3).TableName = "ProcessCAM"
            End If

            Return ds

        End Function

        Public Sub UpdateProcesses(ByVal NewData As DataSet)

            Dim objDB As New VelveTra.Support.Database("p_obj_essentials_processworkstation_update", ConnectString, True)
            objDB.Add("@username", UserName)
            ' GetXml includes the DataSet and table names as element names, so the names set by
            ' GetProcesses reach the procedure. The scalar result is ignored.
            objDB.Add("@xml", NewData.GetXml)
            objDB.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)

        End Sub

    End Class

End Namespace
