using LoRaDataCollector;
using LoRaDataCollectorService;
using Xunit;

public class ParserTests
{
    static byte[] Hex(string hex)
    {
        byte[] bytes = new byte[hex.Length / 2];
        for (int i = 0; i < bytes.Length; i++)
            bytes[i] = System.Convert.ToByte(hex.Substring(i * 2, 2), 16);
        return bytes;
    }

    [Theory]   // one byte short of each layout's minimum
    [InlineData("00120004D201C400002A")]          // legacy 0x12 needs 11
    [InlineData("0019000100640002005A14C4002A")]  // WTR extended 0x19 needs 15
    [InlineData("030000F9002A014148000000")]      // ENG data needs 13
    public void ShortPacketsAreRejected(string hex)
    {
        byte[] fields = Hex(hex);
        Assert.Null(fields[0] == 3 ? MessageParser.ParseENG(fields, hex) : MessageParser.Parse(fields, hex));
    }

    [Fact]
    public void NodeIdLayouts()
    {
        // legacy: bytes 8-10 high to low; ENG: byte 3 low, 4 high, 5 middle
        Assert.Equal(0x2AF9, MessageParser.Parse(Hex("00120004D201C400002AF9"), "").NodeID);
        Assert.Equal(0x012AF9, MessageParser.ParseENG(Hex("030000F9012A014148000000C4"), "").NodeID);
        // 005 CGlobal.vb's new scheme: 8506156 is "3/2/300/1/1/2", and back from the parts as the Modbus caller orders them
        Assert.Equal("3/2/300/1/1/2", Utility.GetLoRaNodeID_NewScheme(8506156));
        Assert.Equal(8506156, Utility.GetLoRaDBNodeID_NewScheme("2", "1", "2", "1", "3", "300"));
    }

    [Fact]
    public void BackChannelDigitsUnderACultureWithADecimalComma()
    {
        var culture = System.Threading.Thread.CurrentThread.CurrentCulture;
        System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("de-DE");
        try
        {
            byte d1 = 0, d2 = 0, d3 = 0, d4 = 0, d5 = 0, decimalPosition = 0, unit = 0;
            new LoRaBackChannelHandler.LoRaBackChannelHandler().GetFormattedData(123.45f, "PSI", 2, ref d1, ref d2, ref d3, ref d4, ref d5, ref decimalPosition, ref unit);
            Assert.Equal(new byte[] { 1, 2, 3, 4, 5, 3 }, new[] { d1, d2, d3, d4, d5, decimalPosition });
        }
        finally
        {
            System.Threading.Thread.CurrentThread.CurrentCulture = culture;
        }
    }

    [Fact]
    public void WtrChannelCountFollowsLength()
    {
        // ENG WTR data: 13 bytes besides 4 per channel; the second channel is the node id + 0x400000
        var one = (WTRReportMessage)MessageParser.ParseENG(Hex("032000F9002A0141480000" + "00" + "5A" + "C4" + "000000"), "");
        var two = (WTRReportMessage)MessageParser.ParseENG(Hex("032000F9002A01414800004120000000" + "5AC4" + "000000"), "");
        Assert.Equal(1, one.NumOfChannels);
        Assert.Equal(2, two.NumOfChannels);
        Assert.Equal(12.5f, one.EngReading);
        Assert.Equal(10f, two.Second_EngReading);
        Assert.Equal(0x2AF9 + 0x400000, two.Second_NodeID);
    }
}
