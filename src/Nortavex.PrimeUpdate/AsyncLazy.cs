// ReSharper disable once CheckNamespace
namespace Nortavex.PrimeUpdate
{
	using System;
	using System.Runtime.CompilerServices;
	using System.Threading.Tasks;

	/// <summary>AsyncLazy initialization.</summary>
	/// <typeparam name="T">Specifies the type of object that is being asynchronously initialized.</typeparam>
	/// <remarks>
	/// This type is fully threadsafe. If multiple threads concurrently read <see cref="Lazy{T}.Value"/>
	/// on the same instance, they will all observe the same value.
	/// </remarks>
	public class AsyncLazy<T> : Lazy<Task<T>>
	{
		/// <summary>Initializes a new instance of the <see cref="AsyncLazy{T}"/> class.</summary>
		/// <param name="valueFactory">The delegate that is invoked to produce the lazily initialized value when it is needed.</param>
		public AsyncLazy(Func<T> valueFactory) :
			base(() => Task.Factory.StartNew(valueFactory))
		{ }

		/// <summary>Initializes a new instance of the <see cref="AsyncLazy{T}"/> class.</summary>
		/// <param name="taskFactory">The asynchronous delegate that is invoked to produce the lazily initialized value when it is needed.</param>
		public AsyncLazy(Func<Task<T>> taskFactory) :
			base(() => Task.Factory.StartNew(taskFactory).Unwrap())
		{ }

		/// <summary>Asynchronously starts the lazy initialization process.</summary>
		public TaskAwaiter<T> GetAwaiter()
		{
			// This lets an instance be awaited directly; the first await starts initialization.
			return Value.GetAwaiter();
		}
	}
}
