namespace Enum.Extensions
{
	/// <summary>Flag helpers for enums. (Inside namespace Enum, System.Enum is written in full.)</summary>
	public static class oclEnumExtensions
	{
		/// <summary>The value with flag added (bitwise OR).</summary>
		public static T Add<T>(this T value, T flag) where T : struct, System.Enum
		{
			ulong ulngSum = System.Convert.ToUInt64(value) | System.Convert.ToUInt64(flag);
			return (T)System.Enum.ToObject(typeof(T), ulngSum);
		}
	}
}
