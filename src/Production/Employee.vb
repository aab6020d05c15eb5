' Configures the base business object for employee records. It names six table aliases, covering
' employees, hourly rates and processes with their meta tables, and the procedures for insert,
' update, delete, search, get-by-ID, export, import and delete-by-ID. The class adds no members of
' its own.
Imports VelveTra.Base
Imports VelveTra.Support

Namespace Production

Public Class Employee
    Inherits BaseBusinessObject

    Public Sub New( _
        ByVal tstrUserName As String, _
        ByVal tstrConnectString As String _
        )

        MyBase.New(tstrUserName, tstrConnectString)

        Me.TableAlias1 = "Employee"
        Me.TableAlias2 = "Employee_Meta"
        Me.TableAlias3 = "EmployeeHourlyRate"
        Me.TableAlias4 = "EmployeeHourlyRate_Meta"
        Me.TableAliasSearch = "Employee"

        Me.TableAlias5 = "EmployeeProcess"
        Me.TableAlias6 = "EmployeeProcess_Meta"

        Me.StoredProcInsert = "p_obj_employee_insert"
        Me.StoredProcUpdate = "p_obj_employee_update"
        Me.StoredProcDelete = "p_obj_employee_delete"

        Me.StoredProcSearch = "p_obj_employee_search"
        Me.StoredProcGetByID = "p_obj_employee_getbyid"
        Me.StoredProcExport = "p_obj_employee_export"
        Me.StoredProcImport = "p_obj_employee_import"
        Me.StoredProcDeleteByID = "p_obj_employee_deletebyid"

    End Sub

End Class

End Namespace
