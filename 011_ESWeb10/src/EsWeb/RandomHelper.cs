/*
 * Builds random codes by drawing single characters, with replacement, from a pool of digits and/or
 * ASCII letters chosen by RandomType flags. The static constructor fills the two fixed tables
 * once, and every RandCode overload funnels into the four-argument one, which assembles the pool,
 * drops excluded entries and then draws each position independently.
 */
using EsWeb.Utility;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Web;

namespace EsWeb
{
    public class RandomHelper
    {
        static readonly string[] numbers;
        static readonly string[] words;

        static RandomHelper()
        {
            numbers = new string[] { "0", "1", "2", "3", "4", "5", "6", "7", "8", "9", };
            words = new string[]
            {
                "a", "b", "c", "d", "e", "f", "g", "h", "i", "j", "k", "l", "m", "n",
                "o", "p", "q", "r", "s", "t", "u", "v", "w", "x", "y", "z", "A", "B",
                "C", "D", "E", "F", "G", "H", "I", "J", "K", "L", "M", "N", "O", "P",
                "Q", "R", "S", "T", "U", "V", "W", "X", "Y", "Z"
            };
        }

        /// <summary>
        /// 生成随机编码
        /// </summary>
        /// <param name="length">编码长度</param>
        /// <param name="randomType">随机类型</param>
        public static string RandCode(int length, RandomType randomType, System.Random random = null)
        {
            return RandCode(length, randomType, random, null);
        }

        /// <summary>
        /// 生成随机编码
        /// </summary>
        /// <param name="length">编码长度</param>
        /// <param name="randomType">随机类型</param>
        /// <param name="excludes">排除项</param>
        public static string RandCode(int length, RandomType randomType, System.Random random, string[] excludes)
        {
            var values = new List<string>();

            // With both flags set, the pool holds 10 digits followed by 52 letters, 62 entries in
            // all.
            if (randomType.HasFlag(RandomType.Numbers))
            {
                values.AddRange(numbers);
            }

            if (randomType.HasFlag(RandomType.Letters))
            {
                values.AddRange(words);
            }

            var sb = new StringBuilder();
            // A new Random per call gets a seed of its own, so calls made close together don't
            // repeat codes.
            if (random == null)
            {
                random = new Random(Guid.NewGuid().GetHashCode());
            }

            if (excludes != null)
            {
                foreach (var value in excludes)
                {
                    // List.Remove drops one matching entry and ignores values not in the pool;
                    // since neither table repeats a value, one removal clears it.
                    values.Remove(value);
                }
            }

            // A length of zero or less skips the loop and returns an empty string.
            for (var i = 0; i < length; i++)
            {
                // The upper bound of Next is exclusive, so the index covers 0 to Count-1; if the
                // pool is empty, Next returns 0 and the indexing below throws
                // ArgumentOutOfRangeException.
                var rand = random.Next(0, values.Count);
                sb.Append(values[rand]);
            }

            return sb.ToString();
        }

        //随机主键 数字
        public static string RandCode(int length)
        {
            // Digits only, with no exclusions and a freshly seeded Random.
            return RandCode(length, RandomType.Numbers, null);
        }
    }
}
