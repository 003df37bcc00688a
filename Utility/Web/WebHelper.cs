using System.Buffers;
using System.Net.Http;
using Microsoft.Extensions.Logging;
using Utility.Logging;

namespace Utility.Web;

public static class WebHelper
{
	private static readonly ILogger _logger = LogHelper.GetLogger(nameof(WebHelper));
	private static readonly HttpClient _client = new() { Timeout = TimeSpan.FromSeconds(30) };

	/// <summary>
	/// A downloaded body held in memory rented from the shared pool; the first <see cref="Length"/>
	/// bytes are the body. Disposing gives the memory back.
	/// </summary>
	public sealed class RentedMemoryNetworkResult : IDisposable
	{
		public IMemoryOwner<byte> MemoryOwner { get; }
		public int Length { get; }

		public RentedMemoryNetworkResult(IMemoryOwner<byte> owner, int length)
		{
			MemoryOwner = owner;
			Length = length;
		}

		public bool IsEmpty() => MemoryOwner == null || Length == 0;

		public void Dispose() => MemoryOwner?.Dispose();
	}

	/// <summary>
	/// Downloads <paramref name="url"/> with a GET, reading the body straight into rented memory.
	/// A failed request gives an empty result.
	/// </summary>
	public static RentedMemoryNetworkResult DownloadMemoryEfficientSync(string url)
	{
		try
		{
			using var response = _client.Send(new HttpRequestMessage(HttpMethod.Get, url), HttpCompletionOption.ResponseHeadersRead);
			if (!response.IsSuccessStatusCode)
			{
				_logger.LogDebug("GET {Url} returned {Status}", url, response.StatusCode);
				return new RentedMemoryNetworkResult(null, 0);
			}
			using Stream body = response.Content.ReadAsStream();
			int capacity = (int)(response.Content.Headers.ContentLength ?? 64 * 1024);
			IMemoryOwner<byte> owner = MemoryPool<byte>.Shared.Rent(Math.Max(capacity, 1));
			int length = 0;
			while (true)
			{
				if (length == owner.Memory.Length)
				{
					IMemoryOwner<byte> bigger = MemoryPool<byte>.Shared.Rent(owner.Memory.Length * 2);
					owner.Memory.CopyTo(bigger.Memory);
					owner.Dispose();
					owner = bigger;
				}
				int read = body.Read(owner.Memory.Span[length..]);
				if (read == 0)
					break;
				length += read;
			}
			return new RentedMemoryNetworkResult(owner, length);
		}
		catch (Exception e) when (e is HttpRequestException or TaskCanceledException or IOException)
		{
			_logger.LogDebug("GET {Url} failed: {Error}", url, e.Message);
			return new RentedMemoryNetworkResult(null, 0);
		}
	}
}
