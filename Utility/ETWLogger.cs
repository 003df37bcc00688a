/*
 * Defines an EventSource that publishes tracing events for startup, tile, splat, frame,
 * screen-update and data-read work, plus memory acquire and release counts. Callers reach it
 * through the static Log field and call each Start method before its End method; sharing a task
 * number with Start and Stop opcodes lets a trace consumer pair the two into a duration. Each
 * method passes its own event id to WriteEvent, and that id must equal the id in its Event
 * attribute.
 */
using System.Diagnostics.Tracing;

namespace Utility;

[EventSource(Name = "GARNEMEX-RAS-General")] //Use for Random General Events
public sealed class ETWLogger : EventSource
{
    /// <summary>
    /// The constructor is private, so every event is raised through this field.
    /// </summary>
    public static ETWLogger Log = new ETWLogger();

    /// <summary>
    /// Each task number groups one Start/Stop pair so that a consumer can match a Stop to the Start
    /// with the same task.
    /// </summary>
    public class Tasks
    {
        public const EventTask Bootup = (EventTask)1;
        public const EventTask Tile = (EventTask)2;
        public const EventTask Splat = (EventTask)3;
        public const EventTask Frame = (EventTask)4;
        public const EventTask ScreenUpdate = (EventTask)5;
        public const EventTask H5Read = (EventTask)6;
        public const EventTask TiffTileRead = (EventTask)7;
    }

    private ETWLogger()
    {
    }

    [Event(1, Opcode = EventOpcode.Start, Task = Tasks.Bootup, Level = EventLevel.Informational)]
    public void StartBootup(string operation)
    {
        // The id and argument order passed to WriteEvent must match the attribute's id and the
        // method's parameters, or the event's description and its payload disagree.
        WriteEvent(1, operation);
    }

    [Event(2, Opcode = EventOpcode.Stop, Task = Tasks.Bootup, Level = EventLevel.Informational)]
    public void EndBootup(string operation)
    {
        WriteEvent(2, operation);
    }

    [Event(3, Opcode = EventOpcode.Start, Task = Tasks.Tile, Level = EventLevel.Informational)]
    public void StartTile()
    {
        WriteEvent(3);
    }

    [Event(4, Opcode = EventOpcode.Stop, Task = Tasks.Tile, Level = EventLevel.Informational)]
    public void EndTile()
    {
        WriteEvent(4);
    }

    /// <summary>
    /// It has no task or opcode, so it is logged as a single standalone event rather than as part
    /// of a duration.
    /// </summary>
    [Event(5, Level = EventLevel.Informational)]
    public void MemoryAcquire(int amount, int reused)
    {
        WriteEvent(5, amount, reused);
    }

    [Event(6, Level = EventLevel.Informational)]
    public void MemoryRelease(int amount)
    {
        WriteEvent(6, amount);
    }

    [Event(7, Opcode = EventOpcode.Start, Task = Tasks.Splat, Level = EventLevel.Informational)]
    public void StartSplat()
    {
        WriteEvent(7);
    }

    [Event(8, Opcode = EventOpcode.Stop, Task = Tasks.Splat, Level = EventLevel.Informational)]
    public void EndSplat(int size)
    {
        WriteEvent(8, size);
    }

    [Event(9, Opcode = EventOpcode.Start, Task = Tasks.Frame, Level = EventLevel.Informational)]
    public void StartFrame(string operation)
    {
        WriteEvent(9, operation);
    }

    [Event(10, Opcode = EventOpcode.Stop, Task = Tasks.Frame, Level = EventLevel.Informational)]
    public void EndFrame(string operation)
    {
        WriteEvent(10, operation);
    }

    [Event(11, Opcode = EventOpcode.Start, Task = Tasks.ScreenUpdate, Level = EventLevel.Informational)]
    public void StartScreenUpdate()
    {
        WriteEvent(11);
    }
    [Event(12, Opcode = EventOpcode.Stop, Task = Tasks.ScreenUpdate, Level = EventLevel.Informational)]
    public void EndScreenUpdate()
    {
        WriteEvent(12);
    }

    [Event(13, Opcode = EventOpcode.Start, Task = Tasks.H5Read, Level = EventLevel.Informational)]
    public void StartH5Read(string dset)
    {
        WriteEvent(13, dset);
    }

    [Event(14, Opcode = EventOpcode.Stop, Task = Tasks.H5Read, Level = EventLevel.Informational)]
    public void EndH5Read(string dset, int bytes)
    {
        WriteEvent(14, dset, bytes);
    }

    /// <summary>
    /// This is the only event under its task, and one call carries the file name, the directory
    /// index and the tile index.
    /// </summary>
    [Event(15, Opcode = EventOpcode.Stop, Task = Tasks.TiffTileRead, Level = EventLevel.Informational)]
    public void TiffTileRead(string tiff, int directory, int tile)
    {
        WriteEvent(15, tiff, directory, tile);
    }
}
