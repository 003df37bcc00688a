/*
 * Animates particles carried through a static velocity field, in pixel coordinates. Each step is
 * drawn as a short line into a persistent bitmap whose alpha fades every frame, which leaves
 * fading trails. The Queue methods only record new settings, and ExecuteUpdateQueue applies them
 * together at the start of each Update, so changes take effect between frames. Each Update moves
 * particles in parallel chunks and draws each step with either a thickened Bresenham line or an
 * anti-aliased line. It then decays alpha and either copies the canvas into a fresh bitmap or
 * blends it over the heatmap base bitmap. The particle bitmap stays locked from construction until
 * Dispose.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Imaging;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading.Tasks;
using Geospatial.Rasters;
using Geospatial.Vectors;
using Geospatial.VelocityFields;
using Utility.Geometry;
using Utility.Patterns;
using Color = System.Drawing.Color;
using Point = Geospatial.Vectors.Point;

namespace Geospatial.Rendering.ParticleTracking
{
	/// <summary> This threaded particle tracing algorithm applies low-level pixel manipulation to
	/// sketch particle tracks directly into bitmap memory. This algorithm manipulates the alpha
	/// values to build a dissolve-ish tracer effect, and can optionally blend the tracers over a heatmap. </summary>
	public class TracerField: ParticleField
	{
		/// <summary>
		/// Alpha removed from every canvas pixel per frame. A pixel at alpha 255 drops to 3 after
		/// 84 frames and is cleared to 0 on the 85th.
		/// </summary>
		public const byte TAIL_CONST_DECAY = 3;
		public const float DEFAULT_LINE_RADIUS = 0.75f;
		public const RungeKuttaOrder DEFAULT_RK = RungeKuttaOrder.Two;
		public const float DEFAULT_DENSITY = 1.5f;
		public const int DEFAULT_LIFETIME = 100;
        public const int DEFAULT_METHOD = 2;
		public float LineRadius { get; private set; }

		/// <summary> This object contains a way to solve the value of the next step along the streamline.
		/// The method can be specified upon construction and can be changed later. </summary>
		public RungeKutta RungeKuttaMethod { get; protected set; }

		/// <summary> The particles that make up the area to project over </summary>
		protected List<Particle> _particles;

		/// <summary> The number of particles that project out along the streamline.
		/// This value follows from the particle density and can be updated later with QueueDensityUpdate </summary>
		public int NumParticles => _particles.Count;

		/// <summary> Selects how each particle step is drawn: 1 draws a thickened Bresenham line,
		/// 2 draws an anti-aliased line. </summary>
		public int LineDrawMethod { get; private set; }



		/// <summary> This value describes the number of steps each particle takes before being reset. This value
		/// can be changed with QueueParticleLifetimeUpdate </summary>
		public int ParticleLifetime { get; protected set; }
        
		/// <summary> Determines whether to render a heatmap as well as the particle animation </summary>
		public bool HeatmapEnabled { get; private set; }

		/// <summary> The number of particles per 1000 valid pixels in the view window </summary>
		public float ParticlesPer1kPixels { get; private set; }

		/// <summary>
		/// When true, each update pass divides the last requested timestep by the view's pixels per
		/// unit. For example, Width 800 over a view 400 units wide gives 2, so a timestep of 0.5
		/// becomes 0.25.
		/// </summary>
		public bool TimestepRelativeToZoom { get; private set; }


		/// <summary>
		/// Pending-change flags. Each Queue method sets one or more of them, and ExecuteUpdateQueue
		/// clears all of them at the end of its pass.
		/// </summary>
		private bool _tsIsQueued, _fieldIsQueued, _densityIsQueued, _colorIsQueued, _methodIsQueued, _radiusIsQueued, _lifetimeIsQueued;
		private bool _tsRelativeToZoomIsQueued;



		/// <summary>
		/// Starts at the constructor timestep and is never cleared, so zoom-relative scaling always
		/// starts from the last requested value rather than from an already divided TimeStep.
		/// </summary>
		private float _tsQueueValue;
		private IStaticVelocityField _fieldQueueValue;
		private float _densityQueuedValue;
		private bool _tsRelativeTOZoomValue;
		private int _methodQueuedValue;
		private float _radiusQueueValue;
		private int _lifetimeQueuedValue;

		/// <summary>
		/// The particle canvas, locked for its whole lifetime so drawing and decay can write
		/// through raw pointers each frame without relocking.
		/// </summary>
		private readonly Bitmap _particleBmp;
		private readonly BitmapData _particleBmpData;

		/// <summary>
		/// Unlocks before disposing because the bitmap has been held locked since construction.
		/// </summary>
		public override void Dispose()
		{
			_particleBmp.UnlockBits(_particleBmpData);
			_particleBmp.Dispose();
		}

		/// <summary>
		/// Pending tail color, seeded from the current TAIL values. The single-channel setters
		/// change these independently, and ExecuteUpdateQueue copies all three at once.
		/// </summary>
		private byte _rQ = (byte)TAIL_R, _gQ = (byte)TAIL_G, _bQ = (byte)TAIL_B;
		private HashSet<Pixel> _globalColoredPixels = new HashSet<Pixel>();
		/// <summary>
		/// Order matters here: the solver is built from the Velocities and TimeStep set by the base
		/// constructor, and GenerateParticleList reads ParticlesPer1kPixels and ValidCells.
		/// _baseBmp is only created when the heatmap is enabled, and only the heatmap drawing path
		/// uses it.
		/// </summary>
		public TracerField(int pxWidth, int pxHeight, Extent viewWindow, IStaticVelocityField field, float timestep, bool enableHeatMap = false)
			: base(field, viewWindow, pxWidth, pxHeight, timestep)
		{
			ParticleLifetime = DEFAULT_LIFETIME;
			LineDrawMethod = DEFAULT_METHOD;
			ParticlesPer1kPixels = DEFAULT_DENSITY;
			LineRadius = DEFAULT_LINE_RADIUS;
            HeatmapEnabled = enableHeatMap;
            RungeKuttaMethod = new RasterRungeKutta(DEFAULT_RK, Velocities, TimeStep);
			_tsQueueValue = TimeStep;

			GenerateParticleList();
			_particleBmp = new Bitmap(Width, Height);
			var particleRect = new Rectangle(0, 0, Width, Height);
			_particleBmpData = _particleBmp.LockBits(particleRect, ImageLockMode.ReadWrite, _particleBmp.PixelFormat);

			if(HeatmapEnabled)
			{
				_baseBmp = new Bitmap(Width, Height);
				UpdateHeatMap();
			}
		}

		/// <summary>
		/// Wraps a raw vector grid as a static field over the view window and delegates to the main
		/// constructor.
		/// </summary>
		public TracerField(int pxWidth, int pxHeight, Extent viewWindow, Vector[,] field, float timestep, bool enableHeatMap = false)
			:this(pxWidth, pxHeight,viewWindow,new ArrayStaticVelocityField(field,viewWindow),timestep,enableHeatMap)
		{
		}

		private void GenerateParticleList()
		{
			// At 1.5 per thousand, 40,000 valid cells give 60 particles. The cast truncates, so
			// fewer than 667 valid cells at that density give none.
			int count = (int)((ParticlesPer1kPixels * ValidCells.Count) / 1000.0f);
            _particles = new List<Particle>(count);
			AddNewParticles(count);
		}

		private void ResizeParticleList()
		{
			int count = (int)((ParticlesPer1kPixels * ValidCells.Count) / 1000.0f);
			int currentCount = _particles.Count;

			if(currentCount == count)
			{
				return;
			}
			
            if(currentCount > count)
			{
				int numToRemove = currentCount - count;
				// Removes from the end, so the remaining particles keep their positions and ages.
				_particles.RemoveRange(currentCount - numToRemove, numToRemove);
			} 
			else 
			{
				int numToAdd = count-currentCount;
				AddNewParticles(numToAdd);
			}
		}

		protected Random _r;
		protected void AddNewParticles(int count)
		{
			// Reseeds from the clock on every call. This same generator is later read by
			// MoveParticles and by lifetime updates.
			_r = new Random((int)(DateTime.Now.Ticks % 2000000000L));
			for(int i = 0; i < count; i ++)
			{
				double a = _r.NextDouble();
				double c = _r.NextDouble();
				// c lies in [0, 1), so the index stays within ValidCells, which must be non-empty
				// whenever count is above zero.
				Pixel px = ValidCells[(int)(c * ValidCells.Count)];
				// The 0.5 offset puts the particle at the pixel centre.
				var pos = new Point(px.X + 0.5f, px.Y + 0.5f);
				// Starting ages are spread over [0, lifetime), so particles don't all reset on the
				// same frame.
				_particles.Add(new Particle((int)((float)a * ParticleLifetime), pos));
			}
		}

		/// <summary>
		/// Only records the value; ParticleLifetime changes at the next Update.
		/// </summary>
		public void QueueParticleLifetimeUpdate(int newLifetime)
		{
			_lifetimeIsQueued = true;
			_lifetimeQueuedValue = newLifetime;
		}	

		public void QueueRadiusUpdate(float newRadius)
		{
			_radiusIsQueued = true;
			_radiusQueueValue = newRadius;
		}

		public void QueueTimestepUpdate(float newTimestep)
		{
			_tsIsQueued = true;
			_tsQueueValue = newTimestep;
		}

		public void QueueTimestepRelativeToZoomUpdate(bool newValue) 
		{
			_tsRelativeToZoomIsQueued = true;
			_tsRelativeTOZoomValue = newValue;
			// Also flags the timestep, so the solver is rebuilt with the rescaled step.
			_tsIsQueued = true;
		}

		public void QueueMethodUpdate(int newMethod)
		{
			_methodIsQueued = true;
			_methodQueuedValue = newMethod;
		}

		public void QueueDensityUpdate(float particlesPer1kPx) 
		{
			_densityIsQueued = true;
			_densityQueuedValue = particlesPer1kPx;
		}

		public void QueueRedUpdate(byte r) 
		{
			_colorIsQueued = true;
			_rQ = r;
		}

		public void QueueGreenUpdate(byte g) 
		{
			_colorIsQueued = true;
			_gQ = g;
		}

		public void QueueBlueUpdate(byte b) 
		{
			_colorIsQueued = true;
			_bQ = b;
		}

		public void QueueColorUpdate(byte r, byte g, byte b)
		{
			_colorIsQueued = true;
			_rQ = r;
			_gQ = g;
			_bQ = b;
		}

		/// <summary>
		/// The grid is mapped onto the current ViewWindow at the time of the call.
		/// </summary>
		public void QueueFieldUpdate(Vector[,] field)
		{
			QueueFieldUpdate(new ArrayStaticVelocityField(field, ViewWindow));
		}

		public void QueueFieldUpdate(IStaticVelocityField field)
		{
			_fieldIsQueued = true;
			_fieldQueueValue = field;
		}

		/// <summary>
		/// Applies plain properties first, then the derived state: timestep scaling, solver
		/// rebuild, re-rasterized velocities and the particle list. Later steps read values that
		/// earlier ones set.
		/// </summary>
		private void ExecuteUpdateQueue()
		{
			if(_radiusIsQueued)
			{
				LineRadius = _radiusQueueValue;
			}

			if(_methodIsQueued)
			{
				LineDrawMethod = _methodQueuedValue;
			}

			if(_tsIsQueued)
			{
				TimeStep = _tsQueueValue;
			}

			if(_lifetimeIsQueued)
			{
				ParticleLifetime = _lifetimeQueuedValue;
			}

			if(_densityIsQueued)
			{
				ParticlesPer1kPixels = _densityQueuedValue;
			}

			if(_fieldIsQueued)
			{
				Field = _fieldQueueValue;
			}

			if(_tsRelativeToZoomIsQueued) 
			{
				TimestepRelativeToZoom = _tsRelativeTOZoomValue;
			}

			if(_colorIsQueued)
			{
				TAIL_R = _rQ;
				TAIL_G = _gQ;
				TAIL_B = _bQ;
				// Runs after all three channels are updated, so the reinitialisation sees the
				// complete new color.
				ReinitializeStaticTrackingVariables();
			}

			// Runs on every pass, not only when something is queued. It recomputes from
			// _tsQueueValue, so repeated frames don't compound the division.
			if(TimestepRelativeToZoom) 
			{
				TimeStep = _tsQueueValue;
				var ppi = (float)(Width / ViewWindow.Width);
				TimeStep /= ppi;
			}

			// The solver captures Velocities and TimeStep when it is built, so it is rebuilt when
			// either changes. A new field is rasterized to the view's pixel grid first, and the
			// existing Runge-Kutta order is kept.
			if(_tsIsQueued || _fieldIsQueued)
			{
				if(_fieldIsQueued)
				{
					Velocities = Field.Rasterize(ViewWindow, Width, Height);
				}

				RungeKuttaMethod = new RasterRungeKutta(RungeKuttaMethod.Order, Velocities, TimeStep);
			}

			// Skipped when the field changes, because the list is regenerated below with the new
			// lifetime anyway.
			if(_lifetimeIsQueued && !_fieldIsQueued)
			{
				foreach(var particle in _particles)
				{
					particle.Age = (int)(_r.NextDouble()*ParticleLifetime);
				}
			}

			// Likewise skipped on a field change, since regeneration already uses the new density.
			if(_densityIsQueued && !_fieldIsQueued)
			{
				ResizeParticleList();
			}

			// A new field changes which cells are valid, so particles are regenerated from the
			// fresh ValidCells.
			if(_fieldIsQueued)
			{
				ValidCells = GetValidVelocityCells();
				GenerateParticleList();

				if(HeatmapEnabled)
				{
					UpdateHeatMap();
				}
			}

			// Cleared only after every step above has read the flags.
			_fieldIsQueued = false;
			_densityIsQueued = false;
			_lifetimeIsQueued = false;
			_tsIsQueued = false;
			_methodIsQueued = false;
			_radiusIsQueued = false;
			_colorIsQueued = false;
			_tsRelativeToZoomIsQueued = false;
		}

		/// <summary>
		/// Replaces the particle with a new one at age zero on a valid cell centre. rand must lie
		/// in [0, 1).
		/// </summary>
		protected void ResetParticle(int particleIdx, double rand)
		{
			var px = ValidCells[(int)(rand * ValidCells.Count)];
			var pos = new Point(px.X+0.5f,px.Y+0.5f);
			_particles[particleIdx] = new Particle(0, pos);
		}

		#region Animation related stuff....

		/// <summary>
		/// Accumulates Stopwatch ticks over up to 100 frames, after which both counters reset.
		/// </summary>
		private long _frameTime;
		private int _frameCount;

		/// <summary>
		/// Queued changes are applied before drawing, so the whole frame uses one consistent set of
		/// settings.
		/// </summary>
		public override Bitmap Update()
		{
			ExecuteUpdateQueue();
			Stopwatch sw = Stopwatch.StartNew();
            
			Bitmap result;
			if(HeatmapEnabled)
			{
				result = DrawLinesWithHeatmap();
			} 
			else 
			{
				result = DrawLinesNoHeatmap();
			}
			
			sw.Stop();
			_frameTime += sw.ElapsedTicks;
			_frameCount++;
			//Restart the frame timing every 100 frames
			if(_frameCount == 100)
			{
				_frameTime = 0;
				_frameCount = 0;
			}
			return result;
		}

		/// <summary>
		/// Locks the heatmap texture and a new result bitmap, moves particles on the persistent
		/// canvas, then decays and blends it into the result. Both locks are released before the
		/// result is returned to the caller.
		/// </summary>
		private unsafe Bitmap DrawLinesWithHeatmap()
		{
			Bitmap result = new Bitmap(Width, Height);
			var rect = new Rectangle(0, 0, Width, Height);
			var textureData = _baseBmp.LockBits(rect, ImageLockMode.ReadWrite, _baseBmp.PixelFormat);
			var resultData = result.LockBits(rect, ImageLockMode.ReadWrite, result.PixelFormat);
			byte* particleBytePtr = (byte*)_particleBmpData.Scan0;
			int* particleIntPtr = (int*)_particleBmpData.Scan0;
			byte* texturePtr = (byte*)textureData.Scan0;
			byte* resultPtr = (byte*)resultData.Scan0;

			MoveParticles(particleIntPtr, particleBytePtr);
			DecayAlphaBlendHeatmap(particleBytePtr, resultPtr, texturePtr);

			_baseBmp.UnlockBits(textureData);
			result.UnlockBits(resultData);
			return result;
		}

		/// <summary>
		/// Draws and fades the persistent canvas, then copies it into a new bitmap, so the caller
		/// gets its own snapshot.
		/// </summary>
		private unsafe Bitmap DrawLinesNoHeatmap()
		{
			Bitmap result = new Bitmap(Width, Height);
			var rect = new Rectangle(0, 0, Width, Height);
			var resultData = result.LockBits(rect, ImageLockMode.ReadWrite, result.PixelFormat);
			byte* particleBytePtr = (byte*)_particleBmpData.Scan0;
			int* particleIntPtr = (int*)_particleBmpData.Scan0;

			MoveParticles(particleIntPtr, particleBytePtr);
			DecayAlphaNoHeatmap(particleBytePtr);
			// Both bitmaps use the default 32bpp ARGB format, so Width * Height * 4 bytes covers
			// the whole image.
			memcpy(resultData.Scan0, _particleBmpData.Scan0, Width * Height * 4);

			result.UnlockBits(resultData);
			return result;
		}

		/// <summary>
		/// Native C runtime memcpy, used for the bulk frame copy.
		/// </summary>
		[DllImport("msvcrt.dll", EntryPoint = "memcpy", CallingConvention = CallingConvention.Cdecl)]
        private static extern IntPtr memcpy(IntPtr dest, IntPtr src, int count);

		/// <summary>
		/// For each particle: reset it if it is off the field; otherwise advance one solver step,
		/// draw the segment, then update its position and age.
		/// </summary>
		private unsafe void MoveParticles(int* particleIntPtr, byte* particleBytePtr)
		{
			//Compute groups of 100 particles
			int numThreads = NumParticles / DEFAULT_LIFETIME;

			// All random draws are made up front on this thread, because System.Random is not
			// thread-safe and MoveRange runs in parallel. Each particle index gets its own value.
			double[] rands = new double[_particles.Count];
			for(int i = 0; i < rands.Length; i ++) 
			{
				rands[i] = _r.NextDouble();
			}

			void MoveRange(int rangeStart, int rangeEnd)
			{
				for(int idx = rangeStart; idx < rangeEnd; idx++)
				{
					Particle particle = _particles[idx];
					Point curPos = particle.Position;
					Vector velocity = GetVelocity(curPos);
					// A position or velocity outside the field resets the particle without drawing
					// anything.
					if(curPos == Point.NullPoint || velocity == Vector.NullVelocity)
					{
						ResetParticle(idx, rands[idx]);
						continue;
					}

					Point nextPos = RungeKuttaMethod.Step(curPos);
					if(nextPos == Point.NullPoint)
					{
						// Falls back to a single Euler step of velocity times TimeStep when the
						// solver returns no point.
						nextPos = curPos.Move(velocity * TimeStep);
					}

					if(LineDrawMethod == 1)
					{
						NaiiveBresenhamThickness(curPos, nextPos, particleIntPtr);
					}
					else if(LineDrawMethod == 2)
					{
						LineWithAA(curPos, nextPos, particleIntPtr, particleBytePtr);
					}
					else
					{
						throw new InvalidOperationException("Unsupported line draw method: " + LineDrawMethod);
					}

					particle.Position = nextPos;
					particle.Age++;
					// Resets only when Age exceeds the lifetime, so a particle that starts at age
					// 0 draws lifetime + 1 steps.
					if(particle.Age > ParticleLifetime)
					{
						ResetParticle(idx, rands[idx]);
					}
				}
			}

			Parallel.For(0, numThreads, t => 
			{
				int start = DEFAULT_LIFETIME * t;
				int end = start + DEFAULT_LIFETIME;
				MoveRange(start, end);
			});

			var finalStart = numThreads * DEFAULT_LIFETIME;
			var finalEnd = _particles.Count;
			MoveRange(finalStart,finalEnd);
		}

		/// <summary>
		/// Draws the centre line and, for a non-zero radius, two copies offset perpendicular by
		/// half the radius on each side, giving a three-line stroke.
		/// </summary>
		private unsafe void NaiiveBresenhamThickness(Point curPos, Point nextPos, int* particleIntPtr)
		{
			BresenhamLine(curPos, nextPos, particleIntPtr);

			if(LineRadius != 0) 
			{
				// Positions are in pixel space, so LineRadius is applied in pixels and the offset
				// lines stay a fixed pixel distance apart at any zoom.
				float ppi = (float)(ViewWindow.Width / Width);
				Vector delta = nextPos - curPos;
				Vector perp1 = delta.Perpendicular(true);
				Vector perp2 = delta.Perpendicular(false);
				perp1.Normalize();
				perp2.Normalize();
				var curPos1 = curPos + perp1 * LineRadius * 0.5f;
				var curPos2 = curPos + perp2 * LineRadius * 0.5f;
				var nextPos1 = curPos1 + delta;
				var nextPos2 = curPos2 + delta;

				BresenhamLine(curPos1, nextPos1, particleIntPtr);
				BresenhamLine(curPos2, nextPos2, particleIntPtr);
			}
		}

		/// <summary>
		/// Endpoints are truncated to whole pixels, and nothing is drawn if the start is out of
		/// bounds. Every branch stops at the first pixel with no velocity, so trails don't paint
		/// into no-data areas.
		/// </summary>
		private unsafe void BresenhamLine(Point curPos, Point nextPos, int* particleIntPtr)
		{
			Pixel start = new Pixel((int)curPos.X, (int)curPos.Y);
			Pixel end = new Pixel((int)nextPos.X, (int)nextPos.Y);
			if(IsOOB(start)) 
			{
				return;
			}
			var y0 = start.Y;
			var y1 = end.Y;
			var x0 = start.X;
			var x1 = end.X;

			void pixel(int x, int y) 
			{
				// Flips y, because bitmap rows run top-down while these pixel coordinates put row
				// 0 at the bottom.
				var ptrY = Height - y - 1;
				particleIntPtr[Width * ptrY + x] = TailColors[0];
			}

			if(start == end) 
			{
				pixel(start.X, start.Y);
				return;
			}

			if(start.X == end.X)
			{
				var y0b = y0;
				var y1b = y1;
				if(y1b < y0b)
				{
					for(int y = y0b; y >= y1b; y--)
					{
						var px = GetVelocity(x0, y);
						if(px == Vector.NullVelocity)
						{
							break;
						}
						pixel(start.X, y);
					}
				} 
				else 
				{
					for(int y = y0b; y <= y1b; y++)
					{
						var px = GetVelocity(x0, y);
						if(px == Vector.NullVelocity)
						{
							break;
						}
						pixel(start.X, y);
					}
				}
				return;
			}

			if(start.Y == end.Y)
			{
				var x0b = x0;
				var x1b = x1;
				if(x1b > x0b)
				{
					for(int x = x0b; x <= x1b; x++)
					{
						var px = GetVelocity(x, y0);
						if(px == Vector.NullVelocity)
						{
							break;
						}
						pixel(x, y0);
					}
				} 
				else 
				{
					for(int x = x0b; x >= x1b; x--)
					{
						var px = GetVelocity(x, y0);
						if(px == Vector.NullVelocity)
						{
							break;
						}
						pixel(x, y0);
					}
				}
				return;
			}

			//https://en.wikipedia.org/wiki/Bresenham's_line_algorithm
			int x0a = start.X;
			int x1a = end.X;
			int y0a = start.Y;
			int y1a = end.Y;

			int dx = Math.Abs(end.X - start.X);
			int dy = Math.Abs(end.Y - start.Y);

			int sx = x0a < x1a ? 1 : -1;
			int sy = y0a < y1a ? 1 : -1;
			// For example, (0,0) to (3,1) gives dx 3, dy 1 and err 2. It plots (0,0), (1,0), (2,1)
			// and (3,1), stepping y only once, when e2 drops below dx.
			int err = dx - dy;
			while(true) 
			{
				Pixel px = new Pixel(x0a, y0a);

				if (IsOOB(px) || GetVelocity(px) == Vector.NullVelocity) 
				{
					break;
				}

				pixel(x0a, y0a);
				if (x0a == x1a && y0a == y1a) 
				{
					break;
				}
				int e2 = 2 * err;
				if (2 * err > -dy) 
				{
					err -= dy;
					x0a += sx;
				}
				if (e2 < dx) 
				{
					err += dx;
					y0a += sy;
				}
			}
				
		}

		/// <summary>
		/// Gathers candidate pixels around the segment, widened by ceil(LineRadius). Each one is
		/// shaded by its distance to the line through both points, picking a TailColors level from
		/// DiagDivValues for slopes between 0.5 and 2 and from VertDivValues otherwise. Returns the
		/// in-bounds candidates, or null when the start is out of bounds.
		/// </summary>
		private unsafe List<Pixel> LineWithAA(Point curPos, Point nextPos, int* particleIntPtr, byte* particleBytePtr)
		{
			if (curPos == nextPos) 
			{
				Pixel px = new Pixel((int)curPos.X, (int)curPos.Y);
				int ptrY = Height - px.Y - 1;
				particleIntPtr[Width * ptrY + px.X] = TailColors[0];
				return new List<Pixel>() { px };
			}

			var dy = nextPos.Y - curPos.Y;
			var dx = nextPos.X - curPos.X;

			int y0 = (int)curPos.Y;
			int x0 = (int)curPos.X;
			int y1 = (int)nextPos.Y;
			int x1 = (int)nextPos.X;

			var dyPx = y1 - y0;
			var dxPx = x1 - x0;




			if (IsOOB(x0,y0)) 
			{
				return null;
			}

			// A radius of 0.75 gives a margin of 1, so each visited cell adds a 3x3 block.
			int pxRadius = (int)Math.Ceiling(LineRadius);
			HashSet<Pixel> candidates = new HashSet<Pixel>();
			if (y0 == y1 && x0 == x1) 
			{
				for (int y = y0 - pxRadius; y <= y0 + pxRadius; y++) 
				{
					for (int x = x0 - pxRadius; x <= x0 + pxRadius; x++) 
					{
						candidates.Add(new Pixel(x, y));
					}
				}
			}
			else if (x0 == x1) 
			{
				int start = y0;
				int end = y1;
				if (y1 > y0) 
				{
					start -= pxRadius;
					end += pxRadius;
					for (int y = start; y <= end; y++) 
					{
						if (GetVelocity(x0,y) == Vector.NullVelocity) 
						{
							break;
						}
						for (int x = x0 - pxRadius; x <= x0 + pxRadius; x++) 
						{
							candidates.Add(new Pixel(x, y));
						}
					}
				} 
				else 
				{
					start += pxRadius;
					end -= pxRadius;
					for (int y = start; y >= end; y--) 
					{
						if (GetVelocity(x0, y) == Vector.NullVelocity) 
						{
							break;
						}
						for (int x = x0 - pxRadius; x <= x0 + pxRadius; x++) 
						{
							candidates.Add(new Pixel(x, y));
						}
					}
				}

			}
			else if (y0 == y1) 
			{
				int start = x0;
				int end = x1;
				if (x1 > x0) 
				{
					start -= pxRadius;
					end += pxRadius;
					for (int y = y0 - pxRadius; y <= y0 + pxRadius; y++) 
					{
						for (int x = start; x <= end; x++) 
						{
							if (y == y0 - pxRadius && GetVelocity(x, y0) == Vector.NullVelocity) 
							{
								break;
							}
							candidates.Add(new Pixel(x, y));
						}
					}
				} 
				else 
				{
					start += pxRadius;
					end -= pxRadius;
					for (int y = y0 - pxRadius; y <= y0 + pxRadius; y++) 
					{
						for (int x = start; x >= end; x--) 
						{
							if (y == y0 - pxRadius && GetVelocity(x, y0) == Vector.NullVelocity) 
							{
								break;
							}
							candidates.Add(new Pixel(x, y));
						}
					}
				}
			}
			else 
			{
				// Walks cell by cell from start to end. At each step it compares where the line
				// crosses the next horizontal edge (vert) with where it crosses the next vertical
				// edge, and moves across whichever comes first. Every visited cell adds a square
				// of radius pxRadius.
				Action<int, int> pixelManhattanExpanded = (int cx, int cy) => 
				{
					for(int xI = cx - pxRadius; xI <= cx + pxRadius; xI ++) 
					{
						for(int yI = cy - pxRadius; yI <= cy + pxRadius; yI++) 
						{
							candidates.Add(new Pixel(xI, yI));
						}
					}
				};

				int x = x0;
				int y = y0;
				pixelManhattanExpanded(x, y);
				if (dxPx > 0) 
				{
					if (dyPx < 0) 
					{
						while (x != x1 || y != y1) 
						{
							if (GetVelocity(x,y) == Vector.NullVelocity) 
							{
								break;
							}
							double vert = (y - curPos.Y) / dy;
							double right = (x + 1 - curPos.X) / dx;
							// Once x reaches x1 only vertical moves remain, and the y guard stops
							// vertical stepping at the end row.
							if (vert < right && y > y1 || x == x1) 
							{
								y--;
							} 
							else 
							{
								x++;
							}
							pixelManhattanExpanded(x, y);

						}
					} 
					else 
					{
						while (x != x1 || y != y1) 
						{
							if (GetVelocity(x,y) == Vector.NullVelocity) 
							{
								break;
							}
							double vert = (y + 1 - curPos.Y) / dy;
							double right = (x + 1 - curPos.X) / dx;
							if (vert < right && y < y1 || x == x1) 
							{
								y++;
							} 
							else 
							{
								x++;
							}
							pixelManhattanExpanded(x, y);

						}
					}
				} 
				else 
				{
					if (dyPx < 0) 
					{
						while (x != x1 || y != y1) 
						{
							if (GetVelocity(x,y) == Vector.NullVelocity) 
							{
								break;
							}
							double vert = (y - curPos.Y) / dy;
							double left = (x - curPos.X) / dx;
							if (vert < left && y > y1 || x == x1) 
							{
								y--;
							} 
							else 
							{
								x--;
							}
							pixelManhattanExpanded(x, y);

						}
					} 
					else 
					{
						while (x != x1 || y != y1) 
						{
							if (GetVelocity(x,y) == Vector.NullVelocity) 
							{
								break;
							}
							double vert = (y + 1 - curPos.Y) / dy;
							double left = (x - curPos.X) / dx;
							if (vert < left && y < y1 || x == x1) 
							{
								y++;
							} 
							else 
							{
								x--;
							}
							pixelManhattanExpanded(x, y);

						}
					}
				}
			}


			double slope = 0;
			if (dx != 0) 
			{
				slope = Math.Abs(dy / dx);
			}

			Action<int, int, int> pixel = (x, y, lvl) => 
			{
				var ptrY = Height - y - 1;
				particleIntPtr[Width * ptrY + x] = TailColors[lvl];
			};

			var validCandidates = new List<Pixel>();
			foreach (var candidate in candidates) 
			{
				if (IsOOB(candidate)) 
				{
					continue;
				}
				validCandidates.Add(candidate);

				var xv = candidate.X + 0.5 - curPos.X;
				var yv = candidate.Y + 0.5 - curPos.Y;
				// Cross product divided by the segment length gives the perpendicular distance. A
				// horizontal step with dx 4 and a candidate centre 1 unit above curPos gives |4 *
				// 1| / 4 = 1.
				var mag = Math.Sqrt(dx*dx + dy*dy);
				var distance = Math.Abs((dx*yv - dy*xv)/mag);

				// Byte offset of the alpha channel, the fourth byte of the 32-bit pixel, in the
				// flipped row.
				int index = (Width * (Height - candidate.Y - 1) + candidate.X) * 4 + 3;
				var curPix = particleBytePtr[index];
				if (slope > 0.5 && slope < 2) 
				{
					for (int i = 0; i < DiagDivValues.Length; i++) {
						if (distance < LineRadius + DiagDivValues[i]) 
						{
							pixel(candidate.X, candidate.Y, i);
							break;
						}
					}
				} 
				else 
				{
					for (int i = 0; i < VertDivValues.Length; i++) 
					{
						if (distance < LineRadius + VertDivValues[i]) 
						{
							pixel(candidate.X, candidate.Y, i);
							break;
						}
					}
				}
				// Only alpha is compared and restored, so the color bytes keep whatever the latest
				// write set.
				var newPix = particleBytePtr[index];
				//Prevent overlaps from overwriting
				if (curPix > newPix) 
				{
					particleBytePtr[index] = curPix;
				}
			}
			return validCandidates;
		}

		/// <summary>
		/// Each parallel task handles one row of Width pixels, 4 bytes each. Alpha decays toward 0
		/// and then weights tail color against texture in B, G, R order, with an opaque result. For
		/// example, alpha 102 decays to 99, giving about 0.39 tail color and 0.61 heatmap.
		/// </summary>
		private unsafe void DecayAlphaBlendHeatmap(byte* particleBytePtr, byte* resultPtr, byte* texturePtr)
		{
			int width = Width;
			int height = Height;
			int numPixels = width * height;
			int pxPerThread = width;
			int numThreads = numPixels / pxPerThread;

			Parallel.For(0,numThreads,t => 
			{
				int start = t * pxPerThread * 4;
				int end = start + (4 * pxPerThread);
				for (int i = start; i < end; i += 4) 
				{
					byte pixA = particleBytePtr[i + 3];
					if (pixA > TAIL_CONST_DECAY) 
					{
						// Subtracts only when alpha is above the decay constant, so the byte never
						// wraps around to a high value.
						pixA -= TAIL_CONST_DECAY;
						particleBytePtr[i + 3] = pixA;
					} 
					else 
					{
						pixA = 0;
						particleBytePtr[i + 3] = 0;
					}

					float percParticle = pixA / 255f;
					float perc = 1 - percParticle;
					resultPtr[i + 0] = (byte)(TAIL_B * percParticle + texturePtr[i + 0] * perc);
					resultPtr[i + 1] = (byte)(TAIL_G * percParticle + texturePtr[i + 1] * perc);
					resultPtr[i + 2] = (byte)(TAIL_R * percParticle + texturePtr[i + 2] * perc);
					resultPtr[i + 3] = 255;
				}
			});
		}

		/// <summary>
		/// The same row-parallel decay without blending; the caller copies the faded canvas as the
		/// frame.
		/// </summary>
		private unsafe void DecayAlphaNoHeatmap(byte* particleBytePtr)
		{
			int width = Width;
			int height = Height;
			int numPixels = width * height;
			int pxPerThread = width;
			int numThreads = numPixels / pxPerThread;

			Parallel.For(0,numThreads,t => 
			{
				int start = t * pxPerThread * 4;
				int end = start + (4 * pxPerThread);
				for (int i = start; i < end; i += 4) 
				{
					byte pixA = particleBytePtr[i + 3];
					if (pixA > TAIL_CONST_DECAY) 
					{
						pixA -= TAIL_CONST_DECAY;
						particleBytePtr[i + 3] = pixA;
					} 
					else 
					{
						pixA = 0;
						particleBytePtr[i + 3] = 0;
					}
				}
			});
		}
#endregion
	}
}
