/*
 * Performs raw RSA in the reverse direction: PrivareEncryption prefixes four random bytes to the
 * data and raises the result to the private exponent, and PublicDecryption raises it to the public
 * exponent and strips the prefix. Both turn key bytes into non-negative BigIntegers through
 * TransValue2UnsignedData, and the ciphertext stays in BigInteger's little-endian form, so
 * PublicDecryption expects input produced by PrivareEncryption.
 */
using System;
using System.Linq;
using System.Text;
using System.Security.Cryptography;
using System.Numerics;

namespace MiviBex.Common
{
	public static class RSAPrivateEncryption
	{
		public static byte[] PrivareEncryption(this RSACryptoServiceProvider rsa, byte[] data)
		{
			if (data == null)
			{
				throw new ArgumentNullException("data");
			}

			if (rsa.PublicOnly)
			{
				throw new InvalidOperationException("该操作不支持公钥");
			}

			//体量限制
			int measure = rsa.KeySize / 8 - 6;
			// Example: a 1024-bit key allows 128 - 6 = 122 bytes, and adding the 4-byte head gives
			// at most 126 bytes, fewer than the 128-byte modulus, so the number stays below n.
			if (data.Length > measure)
			{
				throw new ArgumentOutOfRangeException("data", string.Format("the long of data is more than {0} / 8 - 6 .\ncurrent is {0} - {1} = {2}"
					, rsa.KeySize, measure, data.Length));
			}

			//generate unsigned data
			BigInteger s = TransValue2UnsignedData(AddRandomHead(data));

			RSAParameters p = rsa.ExportParameters(true);
			BigInteger d = TransValue2UnsignedData(p.D);
			BigInteger n = TransValue2UnsignedData(p.Modulus);
			BigInteger m = BigInteger.ModPow(s, d, n);

			return m.ToByteArray();
		}

		public static byte[] PublicDecryption(this RSACryptoServiceProvider rsa, byte[] cipherData)
		{
			if (cipherData == null)
			{
				throw new ArgumentNullException("cipherData");
			}

			BigInteger cdbi = new BigInteger(cipherData);

			RSAParameters keyinfo = rsa.ExportParameters(false);
			BigInteger e = TransValue2UnsignedData(keyinfo.Exponent);
			BigInteger n = TransValue2UnsignedData(keyinfo.Modulus);

			BigInteger m = BigInteger.ModPow(cdbi, e, n);


			byte[] ud = m.ToByteArray();
			// The head's set top bit makes ToByteArray append a 0x00 sign byte. Dropping that byte
			// leaves the reversed padded data, whose last four bytes are the reversed head.
			byte[] u2d = new byte[ud.Length - 1];
			Array.Copy(ud, u2d, u2d.Length);

			u2d = TransUnsignedData2Data(u2d);

			Array.Reverse(u2d);

			return u2d;
		}

		#region 数据处理

		// 根据规定: new BigInteger(byte[]) => 为性能考虑, 数字的字节把最高字节当末位, 凡需要计算的数要经过隔位倒序处理, 正位运数传值也要
		// http://stackoverflow.com/questions/6111629/c-sharp-net-biginteger-issues
		// TransValue2UnsignedData => sign数字最后一位为负(会导致结果取反或者偏移), 需要再加一位0来处理; 
		// Array.Reverse => 倒序, 让末尾的字节移到开始处;
		private static BigInteger TransValue2UnsignedData(byte[] b)
		{
			byte[] data2 = (byte[])b.Clone();
			Array.Reverse(data2);

			byte[] data3 = new byte[data2.Length + 1];
			Array.Copy(data2, data3, data2.Length);

			return new BigInteger(data3);
		}

		// 在数据前加4个随机字节, 首字节最高位置1
		private static byte[] AddRandomHead(byte[] b)
		{
			byte[] head = new byte[4];
			using (var rng = new RNGCryptoServiceProvider())
			{
				rng.GetBytes(head);
			}
			// The set bit also keeps leading zero bytes of the data from vanishing when it becomes
			// a number.
			head[0] = (byte)(head[0] | 128);

			byte[] data = new byte[b.Length + 4];
			Array.Copy(head, data, 4);
			Array.Copy(b, 0, data, 4, b.Length);
			return data;
		}

		// 去掉末尾的4个随机字节
		private static byte[] TransUnsignedData2Data(byte[] d)
		{
			byte[] data = new byte[d.Length - 4];
			Array.Copy(d, data, data.Length);
			return data;
		}

		#endregion 数据处理
	}
}
