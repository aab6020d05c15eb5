' Business object for supplier addition templates. Its constructor passes the user name and
' connection string to the base class and names the AdditionTemplate table and its meta table. It
' sets aliases three to six, import and export to empty, and names the addition-template
' procedures. SaveAsNew adds a separate save path beside the inherited insert and update.
Namespace Suppliers
    Public Class AdditionTemplate
        Inherits VelveTra.Base.BaseBusinessObject

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)

            Me.TableAlias1 = "AdditionTemplate"
            Me.TableAlias2 = "AdditionTemplate_Meta"
            Me.TableAlias3 = ""
            Me.TableAlias4 = ""
            Me.TableAlias5 = ""
            Me.TableAlias6 = ""
            Me.TableAliasSearch = "AdditionTemplate"

            Me.StoredProcInsert = "p_obj_additiontemplate_insert"
            Me.StoredProcUpdate = "p_obj_additiontemplate_update"
            Me.StoredProcDelete = "p_obj_additiontemplate_delete"
            Me.StoredProcSearch = "p_obj_additiontemplate_search"
            Me.StoredProcGetByID = "p_obj_additiontemplate_getbyid"
            Me.StoredProcExport = ""
            Me.StoredProcImport = ""
            Me.StoredProcDeleteByID = "p_obj_additiontemplate_deletebyid"
        End Sub

        ''' <summary>
        ''' Sends the whole data set as XML to the save-as-new procedure and returns its scalar
        ''' result as an Integer; the data set passed in is only read.
        ''' </summary>
        Public Function SaveAsNew(ByVal pobjDataSet As System.Data.DataSet) As Integer
            Dim objDB As VelveTra.Support.Database = New VelveTra.Support.Database("p_obj_additiontemplate_save_as_new", Me.ConnectString, True)
            objDB.Add("@username", Me.UserName)
            objDB.Add("@XML", pobjDataSet.GetXml())
            Return objDB.Execute(VelveTra.Support.Database.ResultType.Scalar, False, True)
        End Function

    End Class
End Namespace
