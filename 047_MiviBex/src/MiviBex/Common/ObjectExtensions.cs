using System;
using System.Collections;
using System.Collections.Generic;
using System.Reflection;

namespace MiviBex.Common
{
	/// <summary>
	/// 任意类型扩展
	/// </summary>
	public static class ObjectExtensions
	{
		public static bool IsNull(this object o)
		{
			return o == null;
		}

		/// <summary>
		/// 将source合并到value自身所表示的实例中
		/// 具有相同Property的值将会被覆盖
		/// should be faster then AutoMapper
		/// </summary>
		/// <typeparam name="T">value类型</typeparam>
		/// <param name="value">value自身</param>
		/// <param name="source">源数据</param>
		/// <param name="exceptProperties">属性名称黑名单 merged时将跳过黑名单中的属性</param>
		/// <returns>value</returns>
		public static T MergeProperty<T>(this T value, object source, List<string> exceptProperties)
		{
			// A null source leaves value untouched and returns it.
			if (source == null)
				return value;

			var sourceType = source.GetType();
			// Only public properties of the static type T are walked, not those of the runtime
			// type of value.
			foreach (var tPro in typeof(T).GetProperties())
			{
				// A null exceptProperties means nothing is skipped; names are matched
				// case-sensitively.
				if (exceptProperties == null || !exceptProperties.Contains(tPro.Name))
				{
					// private or read only property
					// support ignore property by adding a SetMethod == null
					if (tPro.GetSetMethod() == null)
						continue;

					// Source properties are looked up by exact name; a missing match is skipped
					// rather than treated as an error.
					var pro = sourceType.GetProperty(tPro.Name);
					// should do this check, or will cause error when ignore.
					if (pro == null)
						continue;

					var obj = pro.GetValue(source, null);

					// With identical types the value is copied as is, including null.
					if (tPro.PropertyType == pro.PropertyType)
						tPro.SetValue(value, obj, null);
					else if (obj != null && obj != DBNull.Value)
					{
						// some other transfer as well
						// how to enum support, when source is string
						if (tPro.PropertyType.BaseType == typeof(Enum))
						{
							// Enum targets are parsed from the source's text, so an int 2 or the
							// name "Two" both work; an unknown name throws.
							obj = Enum.Parse(tPro.PropertyType, obj.ToString());
						}
						else if (tPro.PropertyType.IsGenericType)
						{
							// Any generic property type is treated as if its first type argument
							// were the target, as with Nullable<int> mapping to int.
							var realType = tPro.PropertyType.GetGenericArguments()[0];
							if (realType.BaseType == typeof(Enum))
							{
								obj = Enum.Parse(realType, obj.SafeToString());
							}
							else
							{
								obj = Convert.ChangeType(obj, realType);
							}
							tPro.SetValue(value, obj, null);
							continue;
						}
						// Other mismatches rely on Convert.ChangeType, which throws if no
						// IConvertible conversion exists.
						tPro.SetValue(value, Convert.ChangeType(obj, tPro.PropertyType), null);
					}
				}
			}

			return value;
		}

		/// <summary>
		/// 将source合并到value自身所表示的实例中
		/// 具有相同Property的值将会被覆盖
		/// should be faster then AutoMapper
		/// </summary>
		/// <typeparam name="T">value类型</typeparam>
		/// <param name="value">value自身</param>
		/// <param name="source">源数据</param>
		/// <returns>value</returns>
		public static T MergeProperty<T>(this T value, object source)
		{
			// Passes an empty skip list so every writable property is considered.
			return MergeProperty<T>(value, source, new List<string>());
		}

		/// <summary>
		/// 检测数组是否为null或为空
		/// </summary>
		/// <param name="collection"></param>
		/// <returns></returns>
		public static bool IsNullOrEmpty(this IEnumerable collection)
		{
			if (collection == null)
				return true;

			// Stops at the first element, so a lazy sequence is enumerated at most one step.
			foreach (var _ in collection)
			{
				return false;
			}
			return true;
		}

		/// <summary>
		/// 如果数组非空则进行元素添加
		/// </summary>
		/// <param name="collection"></param>
		/// <param name="item"></param>
		/// <returns></returns>
		public static void SafeAdd<T>(this ICollection<T> collection, T item)
		{
			// A null collection or a null item is silently ignored.
			if (collection != null && item != null)
			{
				collection.Add(item);
			}
		}

		/// <summary>
		/// 如果条件为真且数组非空则进行元素添加
		/// </summary>
		/// <param name="collection"></param>
		/// <param name="item"></param>
		/// <param name="condition"></param>
		/// <returns></returns>
		public static void SafeAddWhen<T>(this ICollection<T> collection, T item, bool condition)
		{
			if (condition)
				SafeAdd(collection, item);
		}
		/// <summary>
		/// 如果条件为真则进行元素添加
		/// </summary>
		/// <param name="collection"></param>
		/// <param name="item"></param>
		/// <param name="condition"></param>
		/// <returns></returns>
		public static void AddWhen<T>(this ICollection<T> collection, T item, bool condition)
		{
			// Unlike SafeAddWhen, a null collection throws here and null items are added.
			if (condition)
				collection.Add(item);
		}

		/// <summary>
		/// 当对象为null或者DBNull.Value时返回string.Empty
		/// 否则返回调用返回对象自身的ToString()
		/// </summary>
		/// <param name="value"></param>
		/// <returns></returns>
		public static string SafeToString(this object value)
		{
			if (value == null)
				return string.Empty;

			return value.ToString();
		}

		/// <summary>
		/// 当对象为null时返回defaultValue（为null时返回string.Empty）
		/// 否则返回调用返回对象自身的ToString()
		/// </summary>
		/// <param name="value"></param>
		/// <returns></returns>
		public static string SafeToString(this object value, string defaultValue)
		{
			if (value == null)
				return defaultValue ?? string.Empty;

			return value.ToString();
		}

		/// <summary>
		/// 当对象为null时返回string.Empty
		/// 否则返回调用返回对象自身的ToString(格式)
		/// </summary>
		/// <param name="dt"></param>
		/// <param name="format"></param>
		/// <returns></returns>
		public static string SafeTimeToString(this DateTime? dt, string format = "yyyy-MM-dd HH:mm")
		{
			if (!dt.HasValue)
				return string.Empty;

			return dt.Value.ToString(format);
		}

		/// <summary>
		/// 当对象为null时返回string.Empty
		/// 否则返回调用返回对象自身的ToString(格式)
		/// </summary>
		/// <param name="dt"></param>
		/// <param name="format"></param>
		/// <returns></returns>
		public static string SafeToString(this DateTime? dt, string format = "yyyy-MM-dd HH:mm", string defaultValue = null)
		{
			// A supplied defaultValue only replaces a missing date; otherwise a missing date gives
			// string.Empty.
			if (!dt.HasValue && defaultValue != null)
			{
				return defaultValue;
			}
			
			return dt.SafeTimeToString(format);
		}
	}
}
