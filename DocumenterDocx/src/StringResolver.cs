using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Text;

internal static class StringResolver
{
    private static IntKeyStringMap cache;
    private static BinaryStreamReader reader;
    private static byte[] sharedKey;
    private static short keyLength;
    private static int state;
    private static byte[] publicKeyToken;
    private static int stringSeed;
    private static int callerSeed;
    private static CallerKind callerKind;

    [MethodImpl(MethodImplOptions.NoInlining)]
    static StringResolver()
    {
        // Capacity 472 matches the count at which the resource stream is released.
        cache = new IntKeyStringMap(472);
        int depth = 1;
        StackTrace trace = new StackTrace(depth, false);
        depth--;
        StackFrame frame = trace.GetFrame(depth);
        // The seed depends on which kind of caller first touched the class. It is applied to
        // stringSeed in ResolveString, so string positions decode only for the expected caller.
        int seed = 1956128103 ^ 314203620;
        MethodBase method = frame == null ? null : frame.GetMethod();
        if (frame != null)
        {
            seed ^= 314179584;
        }
        Type callerType = method == null ? null : method.DeclaringType;
        if (callerType == typeof(RuntimeMethodHandle))
        {
            seed ^= 807 + depth;
            callerKind |= CallerKind.ReflectionInvoke;
        }
        else if (callerType == null)
        {
            seed ^= 37046;
            callerKind |= CallerKind.NoCaller;
        }
        else if (callerType.Assembly != typeof(StringResolver).Assembly)
        {
            seed ^= 724202217;
            callerKind |= CallerKind.ForeignAssembly;
        }
        else
        {
            seed ^= 24036 - depth;
            callerKind |= CallerKind.OwnAssembly;
        }
        callerSeed += seed;
    }

    /// <summary>
    /// An LZ-style decoder. Each flag byte governs the next eight items, lowest bit first. A set
    /// bit means a 2-byte back-reference: count is the top 6 bits + 3, distance is the low 10 bits.
    /// Example: 0x0C 0x05 copies 6 bytes from 5 back.
    /// </summary>
    private static void Decompress(byte[] source, int offset, byte[] target)
    {
        int written = 0;
        int flags = 0;
        int mask = 128;
        int length = target.Length;
        while (written < length)
        {
            if ((mask = mask << 1) == 256)
            {
                mask = 1;
                flags = source[offset++];
            }
            if ((flags & mask) != 0)
            {
                int count = (source[offset] >> 2) + 3;
                int distance = (source[offset] << 8 | source[offset + 1]) & 1023;
                offset += 2;
                int from = written - distance;
                // A reference before the start stops decoding, leaving the rest of target zero.
                if (from < 0)
                {
                    return;
                }
                // Copies byte by byte, so overlapping runs repeat recent output.
                while (--count >= 0 && written < length)
                {
                    target[written++] = target[from++];
                }
            }
            else
            {
                target[written++] = source[offset++];
            }
        }
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    internal static string ResolveString(int id)
    {
        // The lock serialises the shared reader, stream position and cache.
        lock (cache)
        {
            int seed;
            byte[] key;
            int header;
            while (true)
            {
                string cached = cache.Find(id);
                if (cached != null)
                {
                    return cached;
                }
                if (reader == null)
                {
                    Assembly executing = Assembly.GetExecutingAssembly();
                    state |= 1610370;
                    // Opened lazily on the first uncached lookup and reopened after release.
                    Stream stream = executing.GetManifestResourceStream("\u2006\u2007\u2007\u2008\u200B\u2008\u2009\u2007\u2006");
                    int depth = 1;
                    StackTrace trace = new StackTrace(depth, false);
                    state ^= 6470 | depth;
                    depth--;
                    StackFrame frame = trace.GetFrame(depth);
                    MethodBase method = frame == null ? null : frame.GetMethod();
                    state ^= depth + 128;
                    Type callerType = method == null ? null : method.DeclaringType;
                    if (frame == null)
                    {
                        state ^= 219315;
                    }
                    bool unusualCaller = callerType == typeof(RuntimeMethodHandle);
                    state ^= 160;
                    if (!unusualCaller)
                    {
                        unusualCaller = callerType == null;
                        if (unusualCaller)
                        {
                            state ^= 219283;
                        }
                    }
                    if (unusualCaller == (trace != null))
                    {
                        state ^= 32;
                    }
                    state ^= 6502 | (depth + 1);
                    reader = new BinaryStreamReader(stream);
                    // keyHeader 0 means no shared key. keyLength then gives a fixed per-string key
                    // length, or -1 for a length stored before each string.
                    short keyHeader = (short)(reader.ReadInt16() ^ -24806);
                    if (keyHeader == 0)
                    {
                        keyLength = (short)(reader.ReadInt16() ^ 6329);
                    }
                    else
                    {
                        sharedKey = reader.ReadBytes(keyHeader);
                    }
                    AssemblyName assemblyName;
                    try
                    {
                        assemblyName = executing.GetName();
                    }
                    catch
                    {
                        assemblyName = new AssemblyName(executing.FullName);
                    }
                    publicKeyToken = assemblyName.GetPublicKeyToken();
                    if (publicKeyToken != null && publicKeyToken.Length == 0)
                    {
                        publicKeyToken = null;
                    }
                    seed = callerSeed;
                    callerSeed = 0;
                    long protectionKey = IntegrityGuard.GetProtectionKey();
                    seed ^= (int)protectionKey;
                    seed ^= 665505593;
                    stringSeed = seed;
                    state = (state & 268435314) ^ 6788;
                    // Unless the first caller was in this assembly, state is forced to the value
                    // that makes every lookup return the fixed marker.
                    if ((callerKind & CallerKind.OwnAssembly) == 0)
                    {
                        state = 43962;
                    }
                }
                else
                {
                    seed = stringSeed;
                }

                if (state == 43962)
                {
                    return "X0X";
                }

                // The id, mixed with the seed, is the byte offset of the entry in the resource.
                int position = id ^ 398865480 ^ seed;
                position ^= 453089414;
                reader.GetStream().Position = position;
                if (sharedKey != null)
                {
                    key = sharedKey;
                }
                else
                {
                    short length;
                    if (keyLength == -1)
                    {
                        length = (short)(reader.ReadInt16() ^ 31641 ^ position);
                    }
                    else
                    {
                        length = keyLength;
                    }
                    if (length == 0)
                    {
                        key = null;
                    }
                    else
                    {
                        key = reader.ReadBytes(length);
                        for (int i = 0; i != key.Length; i++)
                        {
                            // Each per-string key byte is mixed with one byte of stringSeed,
                            // cycling through its four bytes.
                            key[i] ^= (byte)(stringSeed >> ((i & 3) << 3));
                        }
                    }
                }
                header = reader.ReadInt32() ^ position ^ -1886805906 ^ seed;
                // A header of -2 marks a redirect. The next 4 bytes give another id, and the loop
                // repeats with it.
                if (header != -2)
                {
                    break;
                }
                byte[] redirect = reader.ReadBytes(4);
                id = -1886805906 ^ seed;
                id = (redirect[2] | redirect[3] << 16 | redirect[0] << 8 | redirect[1] << 24) ^ -id;
            }

            // Header bits: 31 means one byte per char, 30 means compressed, 29 means not cached.
            // The low 29 bits are the stored length.
            bool isSingleByte = (header & int.MinValue) != 0;
            bool isCompressed = (header & 1073741824) != 0;
            bool isVolatile = (header & 536870912) != 0;
            header &= 536870911;
            byte[] data = XorCipher.ApplyXorStream(key, reader.ReadBytes(header));
            if ((publicKeyToken != null) != (state != 1607814))
            {
                for (int i = 0; i < header; i++)
                {
                    // Token bytes are rotated left by 3 and cycled over the 8-byte token.
                    byte tokenByte = publicKeyToken[i & 7];
                    tokenByte = (byte)(tokenByte << 3 | tokenByte >> 5);
                    data[i] = (byte)(data[i] ^ tokenByte);
                }
            }
            int check = state - 12;
            byte[] plain;
            int plainLength;
            if (!isCompressed)
            {
                plain = data;
                plainLength = header;
            }
            else
            {
                // A compressed entry starts with its plain length in a shuffled byte order; data
                // follows at offset 4.
                plainLength = data[2] | data[0] << 16 | data[3] << 8 | data[1] << 24;
                plain = new byte[plainLength];
                Decompress(data, 4, plain);
            }
            string result;
            if (isSingleByte && check == 1607802)
            {
                char[] chars = new char[plainLength];
                for (int i = 0; i < plainLength; i++)
                {
                    chars[i] = (char)plain[i];
                }
                result = new string(chars);
            }
            else
            {
                result = Encoding.Unicode.GetString(plain, 0, plain.Length);
            }
            check += (127 + (check & 3)) << 5;
            // A mismatch in the derived state replaces the text with a hex number rather than
            // throwing.
            if (check != 1611930)
            {
                result = ((id + header) ^ 936568 ^ (check & 1293)).ToString("X");
            }
            // Entries marked not cached are read from the stream on every call.
            if (!isVolatile)
            {
                result = string.Intern(result);
                cache.Insert(id, result);
                // Once all 472 entries are cached, the stream and key material are released.
                if (cache.GetCount() == 472)
                {
                    reader.CloseStream();
                    reader = null;
                    publicKeyToken = null;
                    sharedKey = null;
                }
            }
            return result;
        }
    }

    [Flags]
    private enum CallerKind
    {
        None = 0,
        NoCaller = 1,
        ForeignAssembly = 2,
        ReflectionInvoke = 4,
        OwnAssembly = 16
    }

    private sealed class BinaryStreamReader
    {
        private Stream stream;
        private byte[] buffer;

        public BinaryStreamReader(Stream stream)
        {
            this.stream = stream;
            buffer = new byte[4];
        }

        public Stream GetStream()
        {
            return stream;
        }

        /// <summary>
        /// Values are little-endian.
        /// </summary>
        public short ReadInt16()
        {
            FillBuffer(2);
            return (short)(buffer[0] | buffer[1] << 8);
        }

        public int ReadInt32()
        {
            FillBuffer(4);
            return buffer[0] | buffer[1] << 8 | buffer[2] << 16 | buffer[3] << 24;
        }

        private void ThrowEndOfStream()
        {
            throw new EndOfStreamException();
        }

        private void FillBuffer(int count)
        {
            int offset = 0;
            int read = 0;
            if (count == 1)
            {
                read = stream.ReadByte();
                if (read == -1)
                {
                    ThrowEndOfStream();
                }
                buffer[0] = (byte)read;
                return;
            }
            do
            {
                read = stream.Read(buffer, offset, count - offset);
                if (read == 0)
                {
                    ThrowEndOfStream();
                }
                offset += read;
            }
            while (offset < count);
        }

        public void CloseStream()
        {
            Stream current = stream;
            stream = null;
            if (current != null)
            {
                current.Close();
            }
            buffer = null;
        }

        /// <summary>
        /// May return fewer bytes than asked if the stream ends.
        /// </summary>
        public byte[] ReadBytes(int count)
        {
            if (count < 0)
            {
                throw new ArgumentOutOfRangeException();
            }
            byte[] result = new byte[count];
            int total = 0;
            do
            {
                int read = stream.Read(result, total, count);
                if (read == 0)
                {
                    break;
                }
                total += read;
                count -= read;
            }
            while (count > 0);
            if (total != result.Length)
            {
                byte[] trimmed = new byte[total];
                Buffer.BlockCopy(result, 0, trimmed, 0, total);
                result = trimmed;
            }
            return result;
        }
    }

    /// <summary>
    /// Open addressing with linear probing. The size is a power of two at least twice the capacity,
    /// so 472 gives 1024. A null value marks an empty slot, so null cannot be stored.
    /// </summary>
    internal sealed class IntKeyStringMap
    {
        private Slot[] slots;
        private int count;

        public IntKeyStringMap(int capacity)
        {
            int size = 16;
            capacity <<= 1;
            for (; size < capacity && size > 0; size <<= 1)
            {
            }
            if (size < 0)
            {
                size = 16;
            }
            slots = new Slot[size];
        }

        public int GetCount()
        {
            return count;
        }

        private void Grow()
        {
            Slot[] oldSlots = slots;
            int oldSize = oldSlots.Length;
            int newSize = oldSize * 2;
            if (newSize <= 0)
            {
                return;
            }
            Slot[] newSlots = new Slot[newSize];
            int moved = 0;
            for (int i = 0; i < oldSize; i++)
            {
                string value = oldSlots[i].value;
                if (value != null)
                {
                    int key = oldSlots[i].key;
                    int index = key & newSize - 1;
                    while (true)
                    {
                        if (newSlots[index].value == null)
                        {
                            newSlots[index].value = value;
                            newSlots[index].key = key;
                            moved++;
                            break;
                        }
                        index++;
                        if (index >= newSize)
                        {
                            index = 0;
                        }
                    }
                }
            }
            slots = newSlots;
            count = moved;
        }

        public string Find(int key)
        {
            Slot[] current = slots;
            int size = current.Length;
            // Masking works only because the size is a power of two.
            int index = key & size - 1;
            string result = null;
            while (true)
            {
                if (current[index].key == key)
                {
                    result = current[index].value;
                    break;
                }
                if (current[index].value == null)
                {
                    break;
                }
                index++;
                if (index >= size)
                {
                    index = 0;
                }
            }
            return result;
        }

        public void Insert(int key, string value)
        {
            Slot[] current = slots;
            int size = current.Length;
            int limit = size >> 1;
            int index = key & size - 1;
            while (true)
            {
                int slotKey = current[index].key;
                bool isEmpty = current[index].value == null;
                if (slotKey == key || isEmpty)
                {
                    current[index].value = value;
                    if (isEmpty)
                    {
                        current[index].key = key;
                        count++;
                        // Doubles the table once more than half the slots are used, keeping probe
                        // runs short and guaranteeing an empty slot.
                        if (count > limit)
                        {
                            Grow();
                        }
                    }
                    return;
                }
                index++;
                if (index >= size)
                {
                    index = 0;
                }
            }
        }

        internal struct Slot
        {
            public int key;
            public string value;
        }
    }
}
