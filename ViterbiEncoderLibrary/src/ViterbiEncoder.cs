using System;

namespace ViterbiEncoderLibrary
{   
    public class ViterbiEncoder
    {
        /// <summary>
        /// Shared by GenerateMetrics and DecodeFromSymbolBits, so GenerateMetrics must run before
        /// decoding for the table to hold anything but zeros.
        /// </summary>
        private int[,] mettab = new int[2, 256];

        [System.Runtime.InteropServices.DllImport("ViterbiKernal.dll", EntryPoint = "gen_met")]
        private static extern Int32 gen_met(Int32[,] mettab, Int32 amp, double EsN0, double bias, Int32 scale);

        [System.Runtime.InteropServices.DllImport("ViterbiKernal.dll", EntryPoint = "modulate")]
        private static extern void modulate(byte[] symbols, UInt32 nsyms, double amp);        

        [System.Runtime.InteropServices.DllImport("ViterbiKernal.dll", EntryPoint = "addnoise")]
        private static extern void addnoise(ref byte[] symbols, UInt32 nsyms, double amp);

        //extern int encodeSafe(unsigned char *symbols, unsigned char*data, unsigned nbytes)        
        [System.Runtime.InteropServices.DllImport("ViterbiKernal.dll", EntryPoint = "?encodeSafe@@YAHPAE0I@Z")]     
        private static extern Int32 encodeSafe(byte[] symbols, byte[] data, UInt32 nbytes);

        //unsigned char encode_bit(unsigned char data)
        [System.Runtime.InteropServices.DllImport("ViterbiKernal.dll", EntryPoint = "encodeBit")]     
        private static extern byte encodeBit(byte data);

        [System.Runtime.InteropServices.DllImport("ViterbiKernal.dll", EntryPoint = "viterbi")]
        private static extern Int32 viterbi(ref UInt64 metric, byte[] data, byte[] symbols, UInt32 nbits, Int32[,] mettab);
        
        public Int32 GenerateMetrics(Int32 amplitude, double esNoRationInDB, double bias, Int32 scale)
        {
            return gen_met(mettab, amplitude, esNoRationInDB, bias,scale);
        }

        public void ResetEncoder()
        {
        }

        public byte[] EncodeBytesToSymbolBits(byte[] input)
        {
            //memory taken by one symbols is 16 bytes only! Not 16 bits!
            byte[] symbols = new byte[(16 * input.Length) + 16];

            // The buffer holds 16 symbol bytes per input byte plus 16 more, so 3 input bytes need
            // 64 symbol bytes.
            encodeSafe(symbols, input, (uint)input.Length);
            // Runs over the whole buffer, including the trailing 16 bytes, after encodeSafe has
            // filled it.
            modulate(symbols, (uint)symbols.Length, 100.0);

            return symbols; 
        }

        public byte[] EncodeByteToSymbolsBit(byte[] input)
        {
            // Fixed-size zero array whatever the input; the same holds for the two methods below.
            byte[] symbols = new byte[10];
            return symbols;
        }

        public double[] EncodeToSymbolAngles(byte[] input)
        {
               double[] symbolAngles = new double[10];
               return symbolAngles;
        }

        public byte[] DecodeFromSymbolAngles(double[] angles)
        {
            byte[] symbols = new byte[10];
            return symbols;
        }

        public byte[] DecodeFromSymbolBits(byte[] symbolBits)
        {
            // Passed by reference so the native decoder can write back its path metric, which this
            // method does not return.
            UInt64 metric = 0; //returns metric as value of correspondance
            // Sized as the inverse of EncodeBytesToSymbolBits: 16 symbol bytes per data byte plus
            // 16 trailing bytes, so 48 symbol bytes give 2 data bytes. Inputs shorter than 16
            // bytes make the length negative and throw.
            byte[] decodedData = new byte[(symbolBits.Length / 16) - 1];

            //decodedData will have one symbol/bit less than the encoded data we 
            //originally encoded; the decoder is told its number of bits
            viterbi(ref metric, decodedData, symbolBits, (uint)decodedData.Length * 8, mettab);

            return decodedData;
        }

        /// <summary>
        /// Every value from 3 to 255 maps to 3*PI/2, not only 3.
        /// </summary>
        public double SymbolToAngle(byte s)
        {
            /*
             * Please remember that mapping is specific to soft decoding based convolution-coding
             * we are doing. Here, symbols will have weights out of 256.
             */
            if (s == 0)
            {
                return 0.0; //symbol 000              
            }
            else if (s == 1)
            {
                return (System.Math.PI / 2); //symbol 001
            }
            else if (s == 2)
            {
                return System.Math.PI;
            }
            else
            {
                return (3 * System.Math.PI) / 2;
            }
        }

        public double SoftIQToAngle(byte I, byte Q)
        {
            /* 
             * Mapping of soft IQs is as follows:
                        Q
             I = 228              2
             I = 28     0  28    229
                        1
             So, subdivide the whole signal plane around I = 128 and Q = 128 */
            double Angle;

            // Only the exact corner pairs are matched; any other pair, including points on the
            // edges, falls to the last branch.
            if (I == 28 && Q == 28)
            {                
                Angle = 0;                
            }
            else if (I == 28 && Q == 228)
            {               
                Angle = System.Math.PI / 2;
            }
            else if (I == 228 && Q == 228) //symbol 011 --> third quadrant
            {               
                Angle = System.Math.PI;
            }
            else //symbol 011 --> fourth quadrant
            {                
                Angle = 3 * (System.Math.PI / 2);
            }
            return Angle;
        }

        /// <summary>
        /// The four branches trace a square of side 200 between 28 and 228, one edge per quarter
        /// turn. Angles below 0 or at 2*PI and above fall into the last branch, where the unclamped
        /// offset can leave the byte range before the cast.
        /// </summary>
        public void AngleToSoftIQ(double dblAngle, ref byte bytI, ref byte bytQ)
        {
            /* 
             * Mapping of soft IQs is as follows:
                        Q
             I = 228              2
             I = 28     0  28    229
                        1
             So, subdivide the whole signal plane around I = 128 and Q = 128 */

            /* 
             * Mapping of symbols is as follows::
                        Q
             I = 228              2
             I = 28     0            1
             So, subdivide the whole signal plane around I = 128 and Q = 128 */

            if ((dblAngle >= 0) && (dblAngle < (System.Math.PI / 2.0)))
            {
                //First Quadrant Normalised... constant I and increasing Q
                // First quadrant ends at I = 28, Q = 228
                bytI = 28; //I is constant here
                // Maps the quarter turn linearly onto 28..228 with rounding; an angle of PI/4
                // gives 28 + 100 = 128.
                bytQ = (byte)(28 + (int)(0.5 + 200.0 * dblAngle / (System.Math.PI / 2.0)));
            }
            else if ((dblAngle >= System.Math.PI / 2) && (dblAngle < System.Math.PI))
            {
                //Increasing I but constant Q.
                bytI = (byte)(28 + (int)(0.5 + 200.0 * (dblAngle - System.Math.PI / 2) / (System.Math.PI / 2.0)));
                // Q stays at 228, so the path runs along the top edge from I = 28 to I = 228.
                bytQ = 228; //Q is constant here
            }
            else if ((dblAngle >= System.Math.PI) && (dblAngle < 3 * (System.Math.PI / 2.0)))
            {
                //Oh noes! Third quadrant...
                //Constant I but decreasing Q.
                bytQ = (byte)(228 - (int)(0.5 + 200.0 * (dblAngle - System.Math.PI) / (System.Math.PI / 2.0)));
                bytI = 228; // I is constant here                
            }
            else
            {
                //Downwards to second quadrant...
                // Ahh ... finally I becomes same as distance turns into displacement again.
                bytI = (byte)(228 - (int)(0.5 + 200.0 * (dblAngle - 3.0 * (System.Math.PI / 2.0))
                                                   / (System.Math.PI / 2.0)));
                // Heading towards 28...
                bytQ = 28;
            }
        }
    }

}
