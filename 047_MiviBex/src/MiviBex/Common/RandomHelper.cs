/*
 * Builds random codes by pooling digit and letter strings chosen through RandomType flags,
 * dropping any excluded entries, then appending one pool entry per position. Indices come from a
 * caller-supplied Random when one is given, and otherwise from NextIndex, which draws evenly
 * distributed values from a shared cryptographic generator.
 */
using System;
using System.Collections.Generic;
using System.Security.Cryptography;
using System.Text;

namespace MiviBex.Common
{
    public class RandomHelper
    {
        private static readonly string[] RandomNum;
        private static readonly string[] RandomLetters;
        private static readonly RandomNumberGenerator Rng = RandomNumberGenerator.Create();

        private static int NextIndex(int count)
        {
            if (count <= 0)
            {
                return 0;
            }
            byte[] bytes = new byte[4];
            // Rejection sampling: limit is the largest multiple of count that fits in the uint
            // range, so the accepted values produce each remainder equally often. For count 10,
            // uint.MaxValue % 10 is 5, so limit is 4294967290 and only the top five values are
            // drawn again.
            uint limit = uint.MaxValue - (uint.MaxValue % (uint)count);
            uint value;
            do
            {
                Rng.GetBytes(bytes);
                value = BitConverter.ToUInt32(bytes, 0);
            } while (value >= limit);
            return (int)(value % (uint)count);
        }

        public static string RandCode(int length, RandomType randomType, Random random = null)
        {
            return RandCode(length, randomType, random, null);
        }

        public static string RandCode(int length, RandomType randomType, Random random, string[] excludes)
        {
            List<string> list = new List<string>();
            if (randomType.HasFlag(RandomType.Numbers))
            {
                list.AddRange(RandomNum);
            }
            if (randomType.HasFlag(RandomType.Letters))
            {
                list.AddRange(RandomLetters);
            }
            StringBuilder sb = new StringBuilder();
            if (excludes != null)
            {
                foreach (string s in excludes)
                {
                    // List.Remove drops only the first matching entry, so a string that appears
                    // twice in the pool keeps one copy.
                    list.Remove(s);
                }
            }

            for (int i = 0; i < length; i++)
            {
                int num = random != null ? random.Next(0, list.Count) : NextIndex(list.Count);
                sb.Append(list[num]);
            }
            return sb.ToString();
        }

        public static string RandCode(int length)
        {
            return RandCode(length, RandomType.Numbers, null);
        }
    }
}
