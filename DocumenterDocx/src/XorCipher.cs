internal static class XorCipher
{
    /// <summary>
    /// Decrypts data in place and returns the same array. key needs at least three bytes.
    /// </summary>
    public static byte[] ApplyXorStream(byte[] key, byte[] data)
    {
        byte salt = key[1];
        int length = data.Length;
        byte previous = (byte)((length + 11) ^ (salt + 7));
        uint generator = (key[0] | (uint)key[2] << 8) + ((uint)previous << 3);
        ushort random = 0;
        for (int i = 0; i < length; i++)
        {
            if ((i & 1) == 0)
            {
                // Each step of this linear congruential generator yields 16 bits, used as the
                // masks for two consecutive bytes.
                generator = generator * 214013u + 2531011u;
                random = (ushort)(generator >> 16);
            }
            byte mask = (byte)random;
            random >>= 8;
            byte current = data[i];
            data[i] = (byte)(current ^ salt ^ (previous + 3) ^ mask);
            // Feedback uses the input byte, so each output depends on the preceding input byte.
            previous = current;
        }
        return data;
    }
}
