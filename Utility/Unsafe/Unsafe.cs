using System;
using System.Collections;
using System.Collections.Generic;
using System.Reflection;
using System.Reflection.Emit;

namespace Utility.Unsafe;

/// <summary>
/// Reads and replaces the private fields of List&lt;T&gt; and BitArray by name. If the runtime
/// renames those fields, the field lookup returns null and IL emission fails.
/// </summary>
public class Unsafe
{
	
	/// <summary>
	/// Gets the .Net List's internal storage buffer as a memory up to the size of Count
	/// WARNING: These methods use unsafe code and is dependent on the source List<> type
	/// anything that changes to that type will break this code.
	/// </summary>
	public static Memory<T> GetListBackingBuffer<T>(List<T> lst)
	{
		// The raw array is usually longer than Count; slicing hides slots past Count. Example:
		// Count 3 with capacity 4 gives a 3-element Memory.
		T[] store = UnsafeListAccessor<T>.Getter(lst);
		return new Memory<T>(store, 0, lst.Count);
	}

	/// <summary>
	/// Gets the raw buffer of the List without modifications. 
	/// WARNING: Use extremely cautiously as this can distort the .Net List if used
	/// improperly, as List has a backing buffer that is sometimes much larger than
	/// it reports.
	/// </summary>
	public static T[] GetListRawBackingBuffer<T>(List<T> lst)
	{
		return UnsafeListAccessor<T>.Getter(lst);
	}

	/// <summary>
	/// Sets the raw buffer of the List without modifications.
	/// WARNING: Use extremely cautiously as this can distort the .Net List if used
	/// improperly, as List has a backing buffer that is sometimes much larger than
	/// it reports.
	/// </summary>
	public static void SetListBackingBuffer<T>(List<T> lst, T[] buffer)
	{
		// The list's size becomes the full buffer length, so every slot in the buffer counts as an
		// element.
		UnsafeListAccessor<T>.Setter(lst, buffer, buffer.Length);
	}

	/// <summary>
	/// Gets the .Net BitArray's internal storage buffer up to the length of bits that exist.
	/// WARNING: These methods use unsafe code and is dependent on the source BitArray type
	/// anything that changes to that type will break this code.
	/// </summary>
	public static Memory<int> GetBitArrayBackingBuffer(BitArray ba,
		bool sliceToSize = true)
	{
		int[] store = UnsafeBitArrayAccessor.GetInternalBuffer(ba);
		if (sliceToSize)
		{
			int length = UnsafeBitArrayAccessor.GetInternalLength(ba);
			// Rounds bits up to whole ints. Example: 33 bits gives (33 + 31) / 32 = 2 ints. The
			// long math keeps length + 31 from overflowing.
			int intCount = (int)((length + 31L) / 32);
			return new Memory<int>(store, 0, intCount);
		}
		else
			return store;

	}

	public static void SetBitArrayBackingBuffer(BitArray ba, int[] buffer, int bitCount)
	{
		// The buffer and length are set separately. The caller must supply at least (bitCount +
		// 31) / 32 ints.
		UnsafeBitArrayAccessor.SetInternalBuffer(ba, buffer);
		UnsafeBitArrayAccessor.SetInternalLength(ba, bitCount);

	}
}

/// <summary>
/// Emitted once per T in the static constructor. skipVisibility true lets the IL read private
/// fields.
/// </summary>
static class UnsafeListAccessor<T>
{
	public static Func<List<T>, T[]> Getter;
	public static Action<List<T>, T[], int> Setter;
	static UnsafeListAccessor()
	{
		// Getter
		DynamicMethod get = new("get", MethodAttributes.Static | MethodAttributes.Public, 
			CallingConventions.Standard, typeof(T[]), new Type[] { typeof(List<T>) }, 
			typeof(UnsafeListAccessor<T>), true);
		
		ILGenerator get_il = get.GetILGenerator();
		get_il.Emit(OpCodes.Ldarg_0); // Load List<T> argument
		get_il.Emit(OpCodes.Ldfld, // Replace argument by field
			typeof(List<T>).GetField("_items", BindingFlags.NonPublic | BindingFlags.Instance));
		get_il.Emit(OpCodes.Ret); // Return field	
		
		Getter = (Func<List<T>, T[]>)get.CreateDelegate(typeof(Func<List<T>, T[]>));

			
		// Setter
		DynamicMethod set = new("set", MethodAttributes.Static | MethodAttributes.Public,
			CallingConventions.Standard, null, new[] { typeof(List<T>), typeof(T[]), typeof(int) },
			typeof(UnsafeListAccessor<T>), true);

		ILGenerator set_il = set.GetILGenerator();

		// list._items = buffer
		set_il.Emit(OpCodes.Ldarg_0); // Load list as this
		set_il.Emit(OpCodes.Ldarg_1); // Load buffer
		// _items and _size are written together so Count and the buffer agree.
		set_il.Emit(OpCodes.Stfld,
			typeof(List<T>).GetField("_items", BindingFlags.NonPublic | BindingFlags.Instance));
		
		// list._size = length
		set_il.Emit(OpCodes.Ldarg_0); // Load list as this
		set_il.Emit(OpCodes.Ldarg_2); // Load length
		set_il.Emit(OpCodes.Stfld,
			typeof(List<T>).GetField("_size", BindingFlags.NonPublic | BindingFlags.Instance));

		set_il.Emit(OpCodes.Ret); // Return void
		
		Setter = (Action<List<T>, T[], int>)set.CreateDelegate(typeof(Action<List<T>, T[], int>));
	}
}

/// <summary>
/// Field names are passed as strings, so a missing field only shows up when this type is first
/// used.
/// </summary>
static class UnsafeBitArrayAccessor
{
	public static Func<BitArray, int[]> GetInternalBuffer;
	public static Func<BitArray, int> GetInternalLength;
	public static Action<BitArray, int[]> SetInternalBuffer;
	public static Action<BitArray, int> SetInternalLength;
	static UnsafeBitArrayAccessor()
	{
		ILEmitter.BuildUnsafeAccessor("m_array", out GetInternalBuffer, out SetInternalBuffer);
		ILEmitter.BuildUnsafeAccessor("m_length", out GetInternalLength, out SetInternalLength);
	}
}

/// <summary>
/// Builds a typed getter and setter for one private instance field of TBaseType.
/// </summary>
static class ILEmitter
{

	public static void BuildUnsafeAccessor<TBaseType, TFieldType>(string fieldName, 
		out Func<TBaseType, TFieldType> getter,
		out Action<TBaseType, TFieldType> setter)
	{
		// The dynamic methods are owned by ILEmitter; with skipVisibility set, that lets them read
		// other types' private fields.
		Type owner = typeof(ILEmitter);
		
		// Getter
		DynamicMethod get = new("get", MethodAttributes.Static | MethodAttributes.Public,
			CallingConventions.Standard, typeof(TFieldType), new Type[] { typeof(TBaseType) },
			owner, true);

		ILGenerator get_il = get.GetILGenerator();
		get_il.Emit(OpCodes.Ldarg_0); // Load TBaseType argument
		get_il.Emit(OpCodes.Ldfld, // Replace argument by field
			typeof(TBaseType).GetField(fieldName, BindingFlags.NonPublic | BindingFlags.Instance));
		get_il.Emit(OpCodes.Ret); // Return field	

		getter = (Func<TBaseType, TFieldType>)get.CreateDelegate(typeof(Func<TBaseType, TFieldType>));

		// Setter
		DynamicMethod set = new("set", MethodAttributes.Static | MethodAttributes.Public,
			CallingConventions.Standard, null, new[] { typeof(TBaseType), typeof(TFieldType) },
			owner, true);

		ILGenerator set_il = set.GetILGenerator();

		// source.field = value
		set_il.Emit(OpCodes.Ldarg_0); // Load baseType as this
		set_il.Emit(OpCodes.Ldarg_1); // Load value
		set_il.Emit(OpCodes.Stfld,
			typeof(TBaseType).GetField(fieldName, BindingFlags.NonPublic | BindingFlags.Instance));

		set_il.Emit(OpCodes.Ret); // Return void

		setter = (Action<TBaseType, TFieldType>)set.CreateDelegate(typeof(Action<TBaseType, TFieldType>));

	}
}
