/*
 * Shows the encoder end to end. It builds the soft-decision metric table, encodes ASCII text (the
 * arguments, or "Hello") into symbol bytes and decodes them back. It then prints the fixed
 * symbol-to-angle and angle-to-soft-I/Q mappings.
 */
using System;
using System.Text;
using ViterbiEncoderLibrary;

// Encodes the text given (or "Hello"), decodes it back, and shows a few symbol mappings.
class Program
{
    static void Main(string[] args)
    {
        ViterbiEncoder encoder = new ViterbiEncoder();
        encoder.GenerateMetrics(100, 5.0, 0.5, 4);

        byte[] data = Encoding.ASCII.GetBytes(args.Length > 0 ? string.Join(" ", args) : "Hello");
        byte[] symbols = encoder.EncodeBytesToSymbolBits(data);
        byte[] decoded = encoder.DecodeFromSymbolBits(symbols);
        Console.WriteLine("Input:   " + BitConverter.ToString(data) + "  \"" + Encoding.ASCII.GetString(data) + "\"");
        // Even empty text gives 16 * 0 + 16 = 16 symbol bytes, so reading the first 16 never runs
        // past the buffer.
        Console.WriteLine("Symbols: " + symbols.Length + " bytes, first 16: " + BitConverter.ToString(symbols, 0, 16));
        Console.WriteLine("Decoded: " + BitConverter.ToString(decoded) + "  \"" + Encoding.ASCII.GetString(decoded) + "\"");

        for (byte s = 0; s < 4; s++)
            Console.WriteLine("Symbol " + s + " -> angle " + encoder.SymbolToAngle(s).ToString("0.0000"));
        for (int quarter = 0; quarter < 4; quarter++)
        {
            // Picks the middle of each quarter turn (PI/4, 3PI/4, 5PI/4 and 7PI/4), the midpoints
            // of the square's edges. AngleToSoftIQ maps these to 28/128, 128/228, 228/128 and
            // 128/28.
            double angle = quarter * Math.PI / 2 + Math.PI / 4;
            byte i = 0, q = 0;
            encoder.AngleToSoftIQ(angle, ref i, ref q);
            Console.WriteLine("Angle " + angle.ToString("0.0000") + " -> soft I/Q " + i + "/" + q);
        }
        // 28/228 is one of the exact corner pairs, so this prints PI/2, shown as 1.5708.
        Console.WriteLine("Soft I/Q 28/228 -> angle " + encoder.SoftIQToAngle(28, 228).ToString("0.0000"));
    }
}
