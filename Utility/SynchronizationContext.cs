/*
 * Wraps a dispatcher delegate that runs actions. The parameterless form runs them inline on the
 * calling thread, and implicit conversions let a plain Action<Action> stand in for the wrapper.
 */
using Microsoft.Extensions.Logging;
using System;
using Utility.Logging;

namespace Utility
{
	public class SynchronizationContext : ISynchronizationContext
	{
		private Action<Action> Context { get; }

		public SynchronizationContext(Action<Action> context) => Context = context;
		public SynchronizationContext() => Context = (act) => { act?.Invoke(); };

		public void Sync(Action action)
		{
			Context?.Invoke(action);
		}

		public void Sync()
		{
			// Passes null to the dispatcher, which the default inline dispatcher treats as a
			// no-op.
			Context.Invoke(null);
		}

		public static implicit operator SynchronizationContext(Action<Action> action) => new SynchronizationContext(action);
		public static implicit operator Action<Action>(SynchronizationContext ctx) => ctx.Context;

		public static SynchronizationContext None = new SynchronizationContext();
	}
}
