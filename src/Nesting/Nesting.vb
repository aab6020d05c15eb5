' Loads and saves nesting settings, and stores or clears nest results for a source record. GetByID
' has two paths. When ProductionWorkStationID is above zero, it fetches settings for that
' workstation and, if an earlier Update cached saw blade, grip end zone and angle filler gap
' values, writes them over the first row. Otherwise it runs the plain get-by-ID procedure. Update
' stamps the workstation ID into the saved row and fills that cache, so ProductionWorkStationID
' must be set before both calls for them to agree.
Imports VelveTra.Base
Imports VelveTra.Support

Namespace Nesting

    Public Class Nesting
        Inherits BaseBusinessObject

        ''' <summary>
        ''' A value of zero or less makes GetByID use the plain procedure. Any positive value routes
        ''' GetByID to GetByWorkstationID and is written into the row saved by Update.
        ''' </summary>
        Public ProductionWorkStationID As Integer
        ''' <summary>
        ''' Set by Update only when it has to add the workstation column, and cleared only when the
        ''' base update throws. While it is set, GetByID overwrites row 0 with the three cached
        ''' values below.
        ''' </summary>
        Public workstationvalueset As Boolean
        Public workstationsawblade As Double
        Public workstationendzone As Double
        Public workstationAngleFillerGap As Double

#Region " Constructors "

        Public Sub New(ByVal tstrUserName As String, ByVal tstrConnectString As String)
            MyBase.New(tstrUserName, tstrConnectString)
            Me.TableAlias1 = "Nesting"
            Me.TableAlias2 = "Nesting_Meta"
            Me.TableAliasSearch = "NestingOption"
            Me.StoredProcInsert = ""
            Me.StoredProcUpdate = "p_obj_Nesting_update"
            Me.StoredProcDelete = "p_obj_contractnesting_deletebyid"
            Me.StoredProcDeleteByID = "p_obj_contractnesting_deletebyid"
            Me.StoredProcSearch = ""
            StoredProcGetByID = "p_obj_Nesting_getbyid"
        End Sub


#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Sends the nest result DataSet as XML together with the source type, key, subkey and item
        ''' ID, and discards the scalar result.
        ''' </summary>
        Public Sub InsertItemNest(ByVal tobjDataSet As DataSet, ByVal tintSourceTypeID As Integer, ByVal tintSourceKey As Integer, ByVal tintSourceSubkey As Integer, _
                ByVal tintItemID As Integer)

            Dim lobjDatabase As Database = New Database("p_obj_nest_insert_result", Me.ConnectString, True)

            lobjDatabase.Add("@UserName", Me.UserName)
            lobjDatabase.Add("@XML", tobjDataSet.GetXml)
            lobjDatabase.Add("@SourceTypeID", tintSourceTypeID)
            lobjDatabase.Add("@SourceKey", tintSourceKey)
            lobjDatabase.Add("@SourceSubKey", tintSourceSubkey)
            lobjDatabase.Add("@ItemID", tintItemID)

            lobjDatabase.Execute(Database.ResultType.Scalar, False, True)

        End Sub

        Public Function GetByWorkstationID(ByVal tintEntityID As Integer, ByVal tintWorkStationID As Integer, Optional ByVal tblnCancelRecentlyUsed As Boolean = False) As DataSet

            Dim lobjDatabase As Database = New Database(Me.StoredProcGetByID, Me.ConnectString, True)

            lobjDatabase.Add("@username", Me.UserName)
            lobjDatabase.Add("@id", tintEntityID)
            lobjDatabase.Add("@ProductionWorkStationID", tintWorkStationID)

            If tblnCancelRecentlyUsed Then
                lobjDatabase.Add("@CancelRecentlyUsed", 1)
            End If

            Dim lobjReturn As DataSet = lobjDatabase.Execute(Database.ResultType.DataSet, False, True)

            lobjReturn.DataSetName = Me.TableAlias1 & "Object"
            Me.RenameDataTables(lobjReturn)

            Return lobjReturn

        End Function

        ''' <summary>
        ''' In the workstation path strRunAsUser is ignored and the current user name is sent. When
        ''' cached values are applied, the first table needs at least one row, or Rows(0) throws.
        ''' </summary>
        Public Overrides Function GetByID(ByVal tintEntityID As Integer, Optional ByVal tblnCancelRecentlyUsed As Boolean = False, Optional ByVal strRunAsUser As String = "") As System.Data.DataSet

            If ProductionWorkStationID > 0 Then
                GetByID = GetByWorkstationID(tintEntityID, ProductionWorkStationID, tblnCancelRecentlyUsed)

                If workstationvalueset Then
                    GetByID.Tables(0).Rows(0)("SawBladeThick") = workstationsawblade
                    GetByID.Tables(0).Rows(0)("GripEndZone") = workstationendzone
                    GetByID.Tables(0).Rows(0)("AngleFillerGap") = workstationAngleFillerGap
                End If
                ' Exit Function returns the value already assigned to GetByID and skips the plain
                ' lookup below.
                Exit Function
            End If

            If Me.StoredProcGetByID = "" Then
                Throw New System.Exception("This object does not support GetByID functionality")
            End If

            ' An empty run-as user falls back to the current user, so GetByID(5) sends this
            ' object's own UserName.
            If strRunAsUser = "" Then strRunAsUser = Me.UserName

            Dim lobjDatabase As Database = New Database(Me.StoredProcGetByID, Me.ConnectString, True)

            lobjDatabase.Add("@username", strRunAsUser)
            lobjDatabase.Add("@id", tintEntityID)

            If tblnCancelRecentlyUsed Then
                lobjDatabase.Add("@CancelRecentlyUsed", 1)
            End If

            Dim lobjReturn As DataSet = lobjDatabase.Execute(Database.ResultType.DataSet, False, True)

            lobjReturn.DataSetName = Me.TableAlias1 & "Object"
            Me.RenameDataTables(lobjReturn)

            Return lobjReturn

        End Function

        ''' <summary>
        ''' Casts the argument to DataSet at each access, so any other type throws
        ''' InvalidCastException. Only row 0 of the first table is changed.
        ''' </summary>
        Public Overridable Overloads Sub Update(ByVal tobjDataSet As Object)

            If CType(tobjDataSet, DataSet).Tables(0).Columns.Contains("ProductionWorkStationID") Then
                CType(tobjDataSet, DataSet).Tables(0).Rows(0)("ProductionWorkstationID") = Me.ProductionWorkStationID
            Else
                ' A column added by name alone is typed String, so the workstation ID is stored as
                ' text in it.
                CType(tobjDataSet, DataSet).Tables(0).Columns.Add("ProductionWorkstationID")
                CType(tobjDataSet, DataSet).Tables(0).Rows(0)("ProductionWorkstationID") = Me.ProductionWorkStationID
                workstationvalueset = True

                ' These are cached before MyBase.Update runs. If the update fails the flag is
                ' cleared, so GetByID reads the database again. A null in any of the three columns
                ' throws when converted to Double.
                workstationsawblade = CType(tobjDataSet, DataSet).Tables(0).Rows(0)("SawBladeThick")
                workstationendzone = CType(tobjDataSet, DataSet).Tables(0).Rows(0)("GripEndZone")
                workstationAngleFillerGap = CType(tobjDataSet, DataSet).Tables(0).Rows(0)("AngleFillerGap")
            End If


            Try
                MyBase.Update(tobjDataSet)
            Catch
                ' A bare Throw rethrows the original exception with its stack trace intact.
                workstationvalueset = False
                Throw
            End Try

        End Sub

        ''' <summary>
        ''' Sends only the source type and key; unlike InsertItemNest, no subkey or item ID is
        ''' passed.
        ''' </summary>
        Public Sub DeleteNest(ByVal tintSourceTypeID As Integer, ByVal tintSourceKey As Integer)

            Dim lobjDatabase As Database = New Database("p_obj_nest_delete_result", Me.ConnectString, True)

            lobjDatabase.Add("@UserName", Me.UserName)
            lobjDatabase.Add("@SourceTypeID", tintSourceTypeID)
            lobjDatabase.Add("@SourceKey", tintSourceKey)

            lobjDatabase.Execute(Database.ResultType.Scalar, False, True)

        End Sub

#End Region

    End Class

End Namespace
