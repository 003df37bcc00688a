using System;
using System.Collections.Generic;
using System.Linq;
using Utility;

namespace Geospatial.Rendering
{
    /// <summary>
    /// Represents the state context object for profiled types.
    /// It tracks the profiles available and the state of the current selections.
    /// It is an indexer to a fixed collection of profiles, starting with index 0 up to arbitrary index count.
    /// It reserves a set of negative indicies to represent special "profiles" like "None", "Min" and "Max".
    /// </summary>
    public class ProfileState
    {
        /// <summary>
        /// The handler receives the new index, which may also be one of the sentinel indices.
        /// </summary>
        public delegate void ProfileChangedEvent(int newPfIdx);

        public delegate void ProfileStructureChangedEvent();

        #region consts

        /// <summary>
        /// Sentinel for the "Min" state. It only sits outside the regular range because it is
        /// negative.
        /// </summary>
        public const int MinProfileIndex = int.MinValue;

        /// <summary>
        /// Sentinel for the "Max" state. IsRegularProfileIndex rejects int.MaxValue so that it can
        /// never be read as a list index.
        /// </summary>
        public const int MaxProfileIndex = int.MaxValue;

        /// <summary>
        /// Sentinel for "None". It is the only sentinel that is allowed by default.
        /// </summary>
        public const int NullProfileIndex = -1;

        #endregion

        #region private fields

        /// <summary>
        /// This stays null when the eager constructor is used. Only the lazy constructor uses the
        /// lock.
        /// </summary>
        private readonly object? _pfNameLock;

        private readonly Func<List<string>>? _jitAllocator;

        private List<string>? _pfNames;

        /// <summary>
        /// The current index inside the profiles.
        /// </summary>
        private int _curIdx;

        #endregion

        #region Construction Logic

        /// <summary>
        /// Constructs an profile state obeject.
        /// </summary>
        /// <param name="pfNames"></param>
        public ProfileState(IList<string> pfNames)
        {
            // Copies the names, so later changes to the caller's list do not reach this state.
            _pfNames = pfNames.ToList();
        }

        /// <summary>
        /// Constructs a threadsafe, lazy version.
        /// Whenever a client asks for the profile names, if the collection hasn't been allocated,
        /// it jit allocates it with the func provided. 
        /// </summary>
        /// <param name="jitProfileNameAlloc"></param>
        public ProfileState(Func<List<string>> jitProfileNameAlloc)
        {
            // The name list stays null until Ensure first builds it under this lock.
            _pfNameLock = new object();
            _jitAllocator = jitProfileNameAlloc;
        }

        #endregion

        #region Profile Index 

        public IReadOnlyList<string> ProfileNames => Ensure();

        public int ProfileCount => Ensure().Count;

        /// <summary>
        /// Gets or sets a value indicating whether the profile can be set to the base ground state. 
        /// </summary>
        public bool CanSetMin { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether the profile can be set to the max ground state. 
        /// </summary>
        public bool CanSetMax { get; set; }

        /// <summary>
        /// Null is the only special state allowed by default. Min and Max have to be enabled
        /// explicitly.
        /// </summary>
        public bool CanSetNull { get; set; } = true;

        public bool IsNull => _curIdx == NullProfileIndex;

        public bool IsMax => _curIdx == MaxProfileIndex;

        public bool IsMin => _curIdx == MinProfileIndex;

        public bool IsRegularProfile => IsRegularProfileIndex(_curIdx);

        /// <summary>
        /// Reading ProfileCount can trigger the lazy allocation. For example, with 3 profiles,
        /// indices 0, 1 and 2 are regular and 3 is not.
        /// </summary>
        public bool IsRegularProfileIndex(int idx) => idx is >= 0 and < int.MaxValue && idx < ProfileCount;

        public int CurrentProfileIndex
        {
            get => _curIdx;
            set
            {
                // Setting the same index again does nothing and raises no ProfileChanged event.
                if (_curIdx == value)
                {
                    return;
                }

                if (IsRegularProfileIndex(value))
                {
                    _curIdx = value;
                }
                else if (value == NullProfileIndex && CanSetNull)
                {
                    _curIdx = NullProfileIndex;
                }
                else if (value == MinProfileIndex && CanSetMin)
                {
                    _curIdx = MinProfileIndex;
                }
                else if (value == MaxProfileIndex && CanSetMax)
                {
                    _curIdx = MaxProfileIndex;
                }
                else
                {
                    // Throws for an index that is out of range, and for a sentinel whose CanSet
                    // flag is off, so a rejected value never changes _curIdx.
                    throw new Exception();
                }

                OnProfileIndexChanged(_curIdx);
            }
        }

        public string CurrentProfileName
        {
            get
            {
                // Reads the index once, so all the checks below look at the same value.
                var pfIdx = _curIdx;
                if (IsRegularProfileIndex(pfIdx))
                {
                    return ProfileNames[pfIdx];
                }

                if (pfIdx == MinProfileIndex)
                {
                    return "Min";
                }

                if (pfIdx == MaxProfileIndex)
                {
                    return "Max";
                }

                // Null and any other non-regular index both show as "None".
                return "None";
            }
        }

        #endregion

        #region profile accessors

        public event ProfileChangedEvent? ProfileChanged;

        public event ProfileStructureChangedEvent? ProfileStructureChanged;

        /// <summary>
        /// With zero profiles this sets -1, which is the null sentinel, and it throws if CanSetNull
        /// is false.
        /// </summary>
        public void SetToLastProfile() => CurrentProfileIndex = ProfileCount - 1;

        private void OnProfileIndexChanged(int newPf)
        {
            ProfileChanged?.Invoke(newPf);
        }

        public void AddProfile(string pfName)
        {
            var pfNames = Ensure();
            pfNames.Add(pfName);

            // Only the structure event is raised. The current index and ProfileChanged stay
            // unchanged.
            ProfileStructureChanged?.Invoke();
        }

        public void Link(ProfileState other)
        {
        }

        #endregion

        /// <summary>
        /// Builds the list on first use when the lazy constructor was used. Otherwise it returns
        /// the list that was copied in.
        /// </summary>
        private List<string> Ensure() => LazyThreadsafe<List<string>>.AllocateOnce(ref _pfNames, _pfNameLock, _jitAllocator);
    }
}
