' Declares the reservation kinds for item allocations, together with their table aliases and
' stored procedures, leaving search and delete unset.
Option Strict On

Imports System
Imports VelveTra.Support
Imports VelveTra.Base

Namespace ContractManagement
#Region " Allocation "
    Public Class Allocation
        Inherits BaseBusinessObject

#Region " Enumerators "
        ''' <summary>
        ''' The values 0, 1 and 2 are set explicitly, so stored integers keep their meaning even if
        ''' members are reordered.
        ''' </summary>
        Public Enum enuReservationtype
            Manual = 0
            Prelim = 1
            Detail = 2
        End Enum
#End Region

#Region " Constructors "
        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)
            Me.TableAlias1 = "Allocation"
            Me.TableAlias2 = "Allocation_Meta"
            ' Search and delete have empty names, while insert, update and lookup go through
            ' ItemReservation procedures.
            Me.TableAliasSearch = ""

            Me.StoredProcInsert = "p_obj_ItemReservation_insert"
            Me.StoredProcUpdate = "p_obj_itemreservation_update"
            Me.StoredProcDelete = ""
            Me.StoredProcSearch = ""
            Me.StoredProcGetByID = "p_obj_ItemReservation_getbyid"
        End Sub
#End Region

    End Class
#End Region
End Namespace
