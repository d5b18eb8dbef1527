Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports Xunit

' CGlobal's rules (005): node lists, LoRa node-id schemes, humidity/temperature packing.
Public Class CGlobalTests
    Private ReadOnly g As New CGlobal()

    Public Sub New()
        ' CGlobal.Log writes its errors to c:\WGRlog under the working folder.
        Directory.CreateDirectory("c:/WGRlog")
        Thread.CurrentThread.CurrentCulture = CultureInfo.GetCultureInfo("en-US")
    End Sub

    <Fact>
    Public Sub NodeListParsesRangesLoRaNamesAndRejectsText()
        Assert.Equal(New List(Of Integer) From {3, 4, 5, 4270597}, g.GetNodeList("3-5,4,2/1/42/5"))
        Assert.Equal(New List(Of Integer) From {8506156, 7}, g.GetNodeList("3/2/300/1/1/2,,7,7"))
        Assert.Equal(New List(Of Integer) From {13000, 13001, 13002}, g.GetNodeList("13000-13002"))
        Assert.Empty(g.GetNodeList(""))
        Assert.Empty(g.GetNodeList("5-3"))
        Assert.Null(g.GetNodeList("4,abc"))
    End Sub

    <Fact>
    Public Sub LoRaNodeIdsEncodeAndDecodeInBothSchemes()
        Assert.Equal("2/1/42/5", g.GetLoRaNodeID(&H412A05))
        Assert.Equal(4270597, g.GetLoRaDBNodeID("2/1/42/5"))
        Assert.Equal(0, g.GetLoRaDBNodeID("2/1/42"))
        Assert.Equal("3/2/300/1/1/2", g.GetLoRaNodeID_NewScheme(8506156))
        Assert.Equal(8506156, g.GetLoRaDBNodeID_NewScheme("3/2/300/1/1/2"))
        Assert.Equal("300_2", g.GetLoRaOPCNodeID_NewScheme(8506156))
        Assert.Equal(0, g.GetLoRaDBNodeID_NewScheme("3/2/300"))
    End Sub

    <Fact>
    Public Sub HumidityAndTemperatureDecodeFromPackedReadings()
        Assert.Equal("42% / 72.3", g.GetLoRaHumidityTempValue(185130D, True))
        Assert.Equal("50% / 14.0", g.GetLoRaHumidityTempValue(16751666D, False))
        Assert.Equal("0 / 0", g.GetLoRaHumidityTempLimit(0D, True))
        Assert.Equal("55 / 100", g.GetLoRaHumidityTempLimit(55D, True))
        Assert.Equal("42 / 72", g.GetLoRaHumidityTempLimit(185130D, True))
        Assert.Equal(42, g.GetLoRaHumidityValue(185130D))
        Assert.Equal(72.3D, g.GetLoRaTempValue(185130D, True))
        Assert.Equal(-10D, g.GetLoRaTempValue(16751666D, True))
        Assert.Equal(50D, g.GetLoRaTempLimit(50D, False))
        Assert.Equal(-10D, g.GetLoRaTempLimit(CDec(&HFF9C14), True))
    End Sub
End Class
