' Reads each listed vehicle's odometer and logs it in kilometres against the vehicle's HID. The
' activity queries T_Tesla_List on the FM data source and skips rows without an HID. It wakes each
' remaining car and waits three seconds before asking for its vehicle data. It skips cars whose
' reply reports an error, then parses the JSON and writes one node value per HID.
Imports System.Workflow.ComponentModel

Public Class ReadTeslaMileage
    Inherits Activity

    Protected Overrides Function Execute(executionContext As ActivityExecutionContext) As ActivityExecutionStatus
        Dim _ConfigurationService As DefaultConfigurationService = executionContext.GetService(GetType(DefaultConfigurationService))
        If _ConfigurationService IsNot Nothing Then

            Dim ds As XMLStructure.TORTERIODataSource
            ds = _ConfigurationService.GetOrCreateDatasource("FM")

            Dim LogGuid As String
            LogGuid = "77910B76-B8F9-422B-9E94-1DE5BE752D41"

            Dim sqlstr As String
            sqlstr = "select CarID, HID, RefreshToken from T_Tesla_List"
            Dim dt As DataTable
            dt = ds.RunQuery(sqlstr)
            For Each Row As DataRow In dt.Rows
                Dim carid As String = CStr(Row("CarID"))
                ' A row without an HID has nowhere to store its reading, so it is only logged.
                If Row("HID") Is DBNull.Value Then
                    LogHandler.LogError(GetType(ReadTeslaMileage), "ReadTeslaMileage: " & Row("CarID") & " has no HID")
                Else
                    Dim hid As String = CStr(Row("HID"))
                    Dim _RefreshToken As String = If(Row("RefreshToken") Is DBNull.Value, Nothing, CStr(Row("RefreshToken")))

                    ' The car is woken first and given three seconds; the blocking Wait keeps the
                    ' request for vehicle data until after the pause.
                    Call BLL.TeslaExtensions.WakeUpCar(ds, carid)
                    System.Threading.Tasks.Task.Run(Async Function()
                                                        Threading.Thread.Sleep(3000)
                                                    End Function).Wait()
                    Dim _Data = BLL.TeslaExtensions.GetVehicleDataInternal(ds, "/api/1/vehicles/{vehicle_tag}/vehicle_data", carid)
                    ' Any reply text containing "error": is treated as the car being unreachable;
                    ' the row is logged and the loop moves to the next car.
                    If _Data.Contains("""error"":") Then
                        LogHandler.LogError(GetType(ReadTeslaMileage), "ReadTeslaMileage: " & Row("CarID") & " Is not online")
                        Continue For
                    End If

                    Dim JSON = Newtonsoft.Json.JsonConvert.DeserializeObject(_Data)

                    ' The factor 1.609344 converts miles to kilometres, so an odometer of 1000
                    ' becomes 1609.344.
                    Dim mileage As Object = JSON("response")("vehicle_state")("odometer") * 1.609344

                    ' DataInterface is bound again for each car, before the node calls that need
                    ' it.
                    ADECommon.DataInterface.InitDataSource(ds)


                    Dim _NodeName As String
                    ' One node per HID, for example DOX_COLUMVALUE_Kilometer_V1, so a new reading
                    ' for the same car goes to the same name.
                    _NodeName = "DOX_COLUMVALUE_Kilometer_" & hid
                    Dim _NodeID As Integer
                    _NodeID = ADECommon.DataInterface.CreateNode(ADECommon.DataInterface.GetSourceId(New System.Guid(LogGuid)), CStr(_NodeName), "Kilometer", "", ADECommon.LogValueTypes.Integer, ADECommon.NodeTypes.Table)
                    ADECommon.DataInterface.AssignNodeToHID(ADECommon.DataInterface.GetSourceId(New System.Guid(LogGuid)), CInt(_NodeID), hid, 2)
                    Dim _assignedNode As ADECommon.Node = ADECommon.DataInterface.GetAssignedNode(ADECommon.DataInterface.GetSourceId(New System.Guid(LogGuid)), hid, 2)
                    ADECommon.DataInterface.SetNodeUnit(New Guid(LogGuid), _assignedNode.NodeId, 11) 'In Kilometer
                    ' Rounded to two decimals, 1609.344 is stored as 1609.34 with the current
                    ' time.
                    ADECommon.DataInterface.SetNodeValue(ADECommon.DataInterface.GetSourceId(New System.Guid(LogGuid)), _NodeID, ADECommon.LogValueTypes.Integer, Math.Round(CDbl(mileage), 2), Nothing, Now())
                End If

            Next

        End If

        Return ActivityExecutionStatus.Closed
    End Function
End Class
