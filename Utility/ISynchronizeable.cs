/*
 * Lets an implementing type run an action through its assigned synchronization context, using a
 * default interface method.
 */
using System;
using Microsoft.Extensions.Logging;
using Utility.Logging;

namespace Utility
{
	public interface ISynchronizeable
	{
		ISynchronizationContext SynchronizationContext { get; set; }

		private static readonly Microsoft.Extensions.Logging.ILogger _logger = LogHelper.GetLogger(nameof(ISynchronizeable));

		public void Synchronize(Action action)
		{
			// With no context set, the action is dropped after an error is logged; it is not run
			// inline.
			if ( SynchronizationContext == null ) { _logger.LogError("FAILED to synchronize because of null SynchronizationContext, this is properly due to misordered binding evaluation."); return; }

			SynchronizationContext.Sync(action);
		}
	}
}
