/*
 * Tests the encoder with xUnit. It runs a round trip through the native kernel, first clean and
 * then with injected soft errors. It also checks that too-short symbol input fails, and it pins
 * the exact values of both angle mappings, including their fall-through and wrap-around cases.
 */
using System;
using System.Text;
using ViterbiEncoderLibrary;
using Xunit;

public class ViterbiEncoderTests
{
    [Fact]
    public void EncodeThenDecodeRoundTripsThroughTheKernelAndCorrectsErrors()
    {
        ViterbiEncoder encoder = new ViterbiEncoder();
        encoder.GenerateMetrics(100, 5.0, 0.5, 4);
        // The three escaped bytes add an all-zero, an all-one and an alternating bit pattern to
        // the 14 text characters, 17 bytes in all.
        byte[] data = Encoding.ASCII.GetBytes("CQ CQ de W1AW \x00\xff\x55");

        byte[] symbols = encoder.EncodeBytesToSymbolBits(data);
        // 17 data bytes give 16 * 17 + 16 = 288 symbol bytes.
        Assert.Equal(16 * data.Length + 16, symbols.Length);
        // Before any errors are added, the modulated buffer holds only the two hard levels 28 and
        // 228.
        Assert.All(symbols, s => Assert.True(s == 28 || s == 228));
        Assert.Equal(data, encoder.DecodeFromSymbolBits(symbols));

        // Soft errors: every 13th symbol flipped, every 7th pulled to the middle.
        for (int i = 0; i < symbols.Length; i += 13) symbols[i] = (byte)(256 - symbols[i]);
        // 128 lies halfway between the two levels, so it carries no information. Where both loops
        // hit the same index, this later write wins. For example, 52 is both 4 * 13 and 3 + 7 * 7,
        // so it ends at 128.
        for (int i = 3; i < symbols.Length; i += 7) symbols[i] = 128;
        Assert.Equal(data, encoder.DecodeFromSymbolBits(symbols));
    }

    /// <summary>
    /// In integer division 15 / 16 is 0, so the decoder asks for an array of length -1.
    /// </summary>
    [Fact]
    public void DecodingFewerThanSixteenSymbolBytesThrows()
    {
        // .NET throws OverflowException for the negative length, Mono OutOfMemoryException.
        Assert.ThrowsAny<SystemException>(() => new ViterbiEncoder().DecodeFromSymbolBits(new byte[15]));
    }

    [Fact]
    public void SymbolAndSoftIQMappingsFollowTheirBranches()
    {
        ViterbiEncoder encoder = new ViterbiEncoder();
        Assert.Equal(0.0, encoder.SymbolToAngle(0));
        Assert.Equal(Math.PI / 2, encoder.SymbolToAngle(1));
        Assert.Equal(Math.PI, encoder.SymbolToAngle(2));
        Assert.Equal(3 * Math.PI / 2, encoder.SymbolToAngle(3));
        Assert.Equal(3 * Math.PI / 2, encoder.SymbolToAngle(255));

        Assert.Equal(0.0, encoder.SoftIQToAngle(28, 28));
        Assert.Equal(Math.PI / 2, encoder.SoftIQToAngle(28, 228));
        Assert.Equal(Math.PI, encoder.SoftIQToAngle(228, 228));
        Assert.Equal(3 * Math.PI / 2, encoder.SoftIQToAngle(228, 28));
        Assert.Equal(3 * Math.PI / 2, encoder.SoftIQToAngle(28, 128)); // an edge point is no corner

        // One edge of the square per quarter turn, each starting at its corner.
        AssertSoftIQ(encoder, 0, 28, 28);
        AssertSoftIQ(encoder, Math.PI / 4, 28, 128);
        AssertSoftIQ(encoder, Math.PI / 2, 28, 228);
        AssertSoftIQ(encoder, 3 * Math.PI / 4, 128, 228);
        AssertSoftIQ(encoder, Math.PI, 228, 228);
        AssertSoftIQ(encoder, 5 * Math.PI / 4, 228, 128);
        AssertSoftIQ(encoder, 3 * Math.PI / 2, 228, 28);
        AssertSoftIQ(encoder, 7 * Math.PI / 4, 128, 28);
        // 2*PI and negative angles take the last branch; the offset is not clamped.
        AssertSoftIQ(encoder, 2 * Math.PI, 28, 28);
        // The offset (-PI/2 - 3PI/2) / (PI/2) is -4. Multiplying by 200 gives -800, and adding 0.5
        // gives -799.5, which the int cast truncates to -799. Then 228 + 799 = 1027, which wraps
        // to 3 as a byte.
        AssertSoftIQ(encoder, -Math.PI / 2, unchecked((byte)(228 + 799)), 28);
    }

    private static void AssertSoftIQ(ViterbiEncoder encoder, double angle, byte expectedI, byte expectedQ)
    {
        byte i = 0, q = 0;
        encoder.AngleToSoftIQ(angle, ref i, ref q);
        Assert.Equal(new[] { expectedI, expectedQ }, new[] { i, q });
    }
}
