' Keeps the inherited production process behaviour and swaps in only an Essentials insert stored
' procedure.
Namespace Essentials.Production

    Public Class ProductionProcess
        Inherits VelveTra.Production.ProductionProcess

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)

            StoredProcInsert = "p_obj_essentials_productionprocess_insert"

        End Sub

    End Class

End Namespace
