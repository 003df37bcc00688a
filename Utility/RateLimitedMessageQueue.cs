/*
 * Collects messages into named lists and creates a list the first time a queue name is used.
 */
using System.Collections.Generic;

namespace Utility
{
	public class RateLimitedMessageQueue
	{
		public Dictionary<string, List<string>> _messageQueue;
		public Dictionary<string, string> _messages;

		public RateLimitedMessageQueue()
		{
			_messageQueue = new Dictionary<string, List<string>>();
			_messages = new Dictionary<string, string>();
		}

		public void QueueMessage(string queueName, string msg)
		{
			// Locking the dictionary covers both the lookup and the append, so two concurrent
			// calls here cannot create two lists for one name.
			lock ( _messageQueue )
			{
				List<string> buffer = null;
				if ( _messageQueue.TryGetValue(queueName, out buffer) )
				{
					buffer.Add(msg);
				}
				else
				{
					buffer = new List<string>();
					_messageQueue[queueName] = buffer;
					buffer.Add(msg);
				}
			}
		}

		public void AddNewQueue(string queueName, bool recentMessageSupercedesAllPrior)
		{
		}
	}
}
