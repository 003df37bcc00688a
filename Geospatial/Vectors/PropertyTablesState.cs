/*
 * Pairs a TablesStatus with an optional message; the one-argument constructor leaves Message null.
 */
using Utility;

namespace Geospatial.Vectors
{
    public class PropertyTablesState
    {
        public TablesStatus Status;
        public string Message;
        public PropertyTablesState(TablesStatus status)
        {
            Status = status;
        }
        public PropertyTablesState(TablesStatus status, string message)
        {
            Status = status;
            Message = message;
        }
    }
}
