using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Text;

internal static class IntegrityGuard
{
    /// <summary>
    /// The stored block starts as the encryption of 0, so the first decrypt gives 0, meaning "not
    /// computed yet".
    /// </summary>
    private static TeaCipherState keyState = new TeaCipherState();

    [MethodImpl(MethodImplOptions.NoInlining)]
    internal static long GetProtectionKey()
    {
        // Callers from another assembly, or from an unchecked stack, get a fixed value instead of
        // the real key.
        if (Assembly.GetCallingAssembly() != typeof(IntegrityGuard).Assembly || !IsTrustedCaller())
        {
            return 5038234971328056794L;
        }

        // The lock makes the compute-and-store run once per process. If the computed key were 0,
        // it would be recomputed on every call.
        lock (keyState)
        {
            long key = keyState.DecryptBlock();
            if (key == 0L)
            {
                Assembly assembly = Assembly.GetExecutingAssembly();
                List<byte> bytes = new List<byte>();
                AssemblyName assemblyName;
                try
                {
                    assemblyName = assembly.GetName();
                }
                catch
                {
                    assemblyName = new AssemblyName(assembly.FullName);
                }
                byte[] publicKeyToken = assemblyName.GetPublicKeyToken();
                if (publicKeyToken != null && publicKeyToken.Length == 0)
                {
                    publicKeyToken = null;
                }
                if (publicKeyToken != null)
                {
                    bytes.AddRange(publicKeyToken);
                }
                bytes.AddRange(Encoding.Unicode.GetBytes(assemblyName.Name));
                int typeToken = GetMetadataToken(typeof(IntegrityGuard));
                int seed = MetadataCheckA.ComputeSeed();
                // The bytes of the type token and the seed are interleaved in a fixed order.
                // Changing the order changes the key.
                bytes.Add((byte)(typeToken >> 24));
                bytes.Add((byte)(seed >> 16));
                bytes.Add((byte)(typeToken >> 8));
                bytes.Add((byte)seed);
                bytes.Add((byte)(typeToken >> 16));
                bytes.Add((byte)(seed >> 8));
                bytes.Add((byte)typeToken);
                bytes.Add((byte)(seed >> 24));
                int count = bytes.Count;
                ulong hash = 0ul;
                for (int i = 0; i != count; i++)
                {
                    hash += bytes[i];
                    hash += hash << 20;
                    hash ^= hash >> 12;
                    // Each byte is cleared once hashed, so the list holds no input afterwards.
                    bytes[i] = 0;
                }
                // The final shifts spread the last bytes across all 64 bits.
                hash += hash << 6;
                hash ^= hash >> 22;
                hash += hash << 30;
                key = (long)hash;
                key ^= -1191388132411968720L;
                keyState.EncryptBlock(key);
            }
            return key;
        }
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    private static bool IsTrustedCaller()
    {
        if (!CheckCallerFrame())
        {
            return false;
        }
        return true;
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    private static bool CheckCallerFrame()
    {
        StackTrace trace = new StackTrace();
        // Frame 0 is this method, 1 is IsTrustedCaller, 2 is the guarded method, so frame 3 is the
        // caller being checked.
        StackFrame frame = trace.GetFrame(3);
        MethodBase method = frame == null ? null : frame.GetMethod();
        Type callerType = method == null ? null : method.DeclaringType;
        // Calls arriving through reflection invoke are rejected.
        if (callerType == typeof(RuntimeMethodHandle))
        {
            return false;
        }
        if (callerType == null)
        {
            return false;
        }
        if (callerType.Assembly != typeof(IntegrityGuard).Assembly)
        {
            return false;
        }
        return true;
    }

    private static int GetMetadataToken(Type type)
    {
        return type.MetadataToken;
    }

    /// <summary>
    /// Each MetadataCheck class mixes metadata tokens of these nested types. Results depend on this
    /// assembly's metadata layout, so adding, removing or reordering types changes them. Untrusted
    /// callers get a fixed constant.
    /// </summary>
    private sealed class MetadataCheckA
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static int ComputeSeed()
        {
            if (Assembly.GetCallingAssembly() != typeof(MetadataCheckA).Assembly || !IsTrustedCaller())
            {
                return -1509110933;
            }
            // The call chain E, F, B, D, C has no cycles. Keep it acyclic.
            return MixOps.XorDifference(
                MixOps.SubXor(GetMetadataToken(typeof(MetadataCheckD)),
                    MixOps.XorDifference(GetMetadataToken(typeof(MetadataCheckA)), GetMetadataToken(typeof(MetadataCheckF)))),
                MetadataCheckE.ComputeHashE());
        }
    }

    private sealed class MetadataCheckB
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static int ComputeHashB()
        {
            if (Assembly.GetCallingAssembly() != typeof(MetadataCheckB).Assembly || !IsTrustedCaller())
            {
                return 1294352278;
            }
            return unchecked(MixOps.XorDifference(
                MixOps.XorOffset(MetadataCheckD.ComputeHashD() ^ 527758446, GetMetadataToken(typeof(MetadataCheckC))),
                MixOps.SubXor(GetMetadataToken(typeof(MetadataCheckA)) ^ GetMetadataToken(typeof(MetadataCheckE)), 32392214)));
        }
    }

    private sealed class MetadataCheckC
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static int ComputeHashC()
        {
            if (Assembly.GetCallingAssembly() != typeof(MetadataCheckC).Assembly || !IsTrustedCaller())
            {
                return 402344241;
            }
            return MixOps.XorDifference(GetMetadataToken(typeof(MetadataCheckC)),
                MixOps.XorOffset(GetMetadataToken(typeof(MetadataCheckA)),
                    MixOps.SubXor(GetMetadataToken(typeof(MetadataCheckD)),
                        MixOps.XorDifference(GetMetadataToken(typeof(MetadataCheckB)),
                            MixOps.XorOffset(GetMetadataToken(typeof(MetadataCheckF)), GetMetadataToken(typeof(MetadataCheckE)))))));
        }
    }

    private sealed class MetadataCheckD
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static int ComputeHashD()
        {
            if (Assembly.GetCallingAssembly() != typeof(MetadataCheckD).Assembly || !IsTrustedCaller())
            {
                return -82806859;
            }
            return MixOps.XorOffset(GetMetadataToken(typeof(MetadataCheckB)),
                GetMetadataToken(typeof(MetadataCheckC)) ^ MixOps.SubXor(GetMetadataToken(typeof(MetadataCheckD)),
                    MixOps.XorDifference(GetMetadataToken(typeof(MetadataCheckE)), MetadataCheckC.ComputeHashC())));
        }
    }

    /// <summary>
    /// A 64-bit value held encrypted with the 32-round TEA scheme. The delta -1640531527 is
    /// 0x9E3779B9.
    /// </summary>
    private sealed class TeaCipherState
    {
        private int low;
        private int high;

        internal TeaCipherState()
        {
            // Stores the encryption of 0, which GetProtectionKey reads as "empty".
            EncryptBlock(0L);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal long DecryptBlock()
        {
            if (Assembly.GetCallingAssembly() != typeof(TeaCipherState).Assembly)
            {
                return 2918384L;
            }
            if (!IsTrustedCaller())
            {
                return 2918384L;
            }
            // The key words must match EncryptBlock exactly; only the assignment order differs.
            int[] key = new int[4];
            key[3] = 1518433411;
            key[1] = -1863643514;
            key[2] = 64474378;
            key[0] = -1554687408;
            int first = low;
            int second = high;
            int delta = -1640531527;
            // The sum starts at 32 × delta mod 2^32 (0xC6EF3720), and the rounds undo EncryptBlock
            // in reverse order.
            int sum = -957401312;
            for (int round = 0; round != 32; round++)
            {
                second -= ((first << 4 ^ first >> 5) + first) ^ (sum + key[sum >> 11 & 3]);
                sum -= delta;
                first -= ((second << 4 ^ second >> 5) + second) ^ (sum + key[sum & 3]);
            }
            for (int i = 0; i != 4; i++)
            {
                key[i] = 0;
            }
            ulong result = (ulong)second << 32;
            result |= (uint)first;
            return (long)result;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal void EncryptBlock(long value)
        {
            if (Assembly.GetCallingAssembly() != typeof(TeaCipherState).Assembly)
            {
                return;
            }
            if (!IsTrustedCaller())
            {
                return;
            }
            int[] key = new int[4];
            key[1] = -1863643514;
            key[0] = -1554687408;
            key[2] = 64474378;
            key[3] = 1518433411;
            int delta = -1640531527;
            int first = (int)value;
            int second = (int)(value >> 32);
            int sum = 0;
            for (int round = 0; round != 32; round++)
            {
                first += ((second << 4 ^ second >> 5) + second) ^ (sum + key[sum & 3]);
                sum += delta;
                second += ((first << 4 ^ first >> 5) + first) ^ (sum + key[sum >> 11 & 3]);
            }
            for (int i = 0; i != 4; i++)
            {
                key[i] = 0;
            }
            low = first;
            high = second;
        }
    }

    private sealed class MetadataCheckE
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static int ComputeHashE()
        {
            if (Assembly.GetCallingAssembly() != typeof(MetadataCheckE).Assembly || !IsTrustedCaller())
            {
                return 1106695601;
            }
            return MixOps.XorOffset(GetMetadataToken(typeof(MetadataCheckE)),
                MixOps.XorDifference(
                    MixOps.SubXor(GetMetadataToken(typeof(MetadataCheckF)), GetMetadataToken(typeof(MetadataCheckA))),
                    MixOps.XorDifference(GetMetadataToken(typeof(MetadataCheckB)) ^ -605921292, MetadataCheckF.ComputeHashF())));
        }
    }

    private sealed class MetadataCheckF
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static int ComputeHashF()
        {
            if (Assembly.GetCallingAssembly() != typeof(MetadataCheckF).Assembly || !IsTrustedCaller())
            {
                return -56237163;
            }
            return MixOps.SubXor(
                MixOps.SubXor(MetadataCheckB.ComputeHashB(),
                    MixOps.XorOffset(GetMetadataToken(typeof(MetadataCheckF)), MetadataCheckD.ComputeHashD())),
                GetMetadataToken(typeof(MetadataCheckE)));
        }
    }

    private static class MixOps
    {
        internal static int XorOffset(int left, int right)
        {
            return unchecked(left ^ (right - 1069498215));
        }

        internal static int SubXor(int left, int right)
        {
            return unchecked((left + 1407795534) ^ (right + 284971057));
        }

        internal static int XorDifference(int left, int right)
        {
            return unchecked(left ^ ((right + 607644100) ^ (left - right)));
        }
    }
}
