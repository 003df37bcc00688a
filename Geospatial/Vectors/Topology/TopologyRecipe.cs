/*
 * Parses and runs a small text language of mesh post-processing steps, written like
 * Smooth(count=5, sliding=false); Split(threshold=0.75), with optional semicolons and lines
 * starting with '#' skipped. A recursive-descent parser threads a ParseState through its methods,
 * consuming the buffer from the front, looks each step name up case-insensitively in a table of
 * TopologyStep subclasses, creates the step by reflection and sets its public fields by name
 * through TrySetParameter. Each step's Apply forwards those fields as options to a mesh worker.
 * Recipes stream as source text only and are reparsed when read back.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Reflection;
using Geospatial.GIS.CellMaps;
using Geospatial.Vectors.MeshTopology;
using Utility.Extensions;
using Utility.Progress;
using Utility.Systems;

namespace Geospatial.Vectors.Topology;

/// <summary>
/// Compares and hashes char memory ordinally ignoring case, so slices of the recipe text match
/// table keys without allocating strings, and "smooth" finds "Smooth".
/// </summary>
public class MemStringEqualityComparer : IEqualityComparer<ReadOnlyMemory<char>> {
	public int GetHashCode(ReadOnlyMemory<char> obj) {
		return string.GetHashCode(obj.Span, StringComparison.OrdinalIgnoreCase);
	}

	public bool Equals(ReadOnlyMemory<char> x, ReadOnlyMemory<char> y) {
		return x.Span.Equals(y.Span, StringComparison.OrdinalIgnoreCase);
	}
}
/// <summary>
/// Base step: its Apply changes nothing and reports success. Public instance fields of subclasses
/// double as the recipe's parameter names.
/// </summary>
public class TopologyStep {
	public virtual string name => null;

	public static TopologyStep NullStep => new NullStep();

	public virtual bool IsNull() {
		return false;
	}

	public virtual bool Apply(SlidingMesh mesh, MeshRegionMetadata md, ProgressReporter reporter = null) {
		return true;
	}

	public virtual bool Apply(SlidingMesh mesh) {
		return Apply(mesh, MeshRegionMetadata.NullMetadata());
	}

	/// <summary>
	/// Finds a public instance field by name ignoring case and parses the value for double, int or
	/// bool fields. Returns false when no field matches or the value does not parse. With step null
	/// it only validates and returns true without setting anything, which is how text-only
	/// validation works.
	/// </summary>
	public static bool TrySetParameter(Type myType, ReadOnlyMemory<char> key, ReadOnlyMemory<char> value, TopologyStep step = null) {
		FieldInfo fieldInfo = myType.GetField(key.ToString(), BindingFlags.IgnoreCase | BindingFlags.Public | BindingFlags.Instance);
		if (fieldInfo == null) {
			return false;
		}


		if (fieldInfo.FieldType == typeof(double)) {
			double result;
			// Invariant culture, so "0.75" parses the same on every machine; the float style also
			// accepts exponents and thousands separators.
			if (!double.TryParse(value.Span, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out result)) {
				return false;
			}

			if (step != null) {
				fieldInfo.SetValue(step, result);
				return true;
			}
		} else if (fieldInfo.FieldType == typeof(int)) {
			int result;
			if (!int.TryParse(value.Span, out result)) {
				return false;
			}

			if (step != null) {
				fieldInfo.SetValue(step, result);
				return true;
			}
		} else if (fieldInfo.FieldType == typeof(bool)) {
			bool result;
			ReadOnlySpan<char> check = value.Span;
			// Accepted spellings, any case: true, t, 1, yes and false, f, 0, no; anything else
			// fails.
			if (check.Equals("true".AsSpan(), StringComparison.OrdinalIgnoreCase) ||
			    check.Equals("t".AsSpan(), StringComparison.OrdinalIgnoreCase) ||
			    check.Equals("1".AsSpan(), StringComparison.OrdinalIgnoreCase) ||
			    check.Equals("yes".AsSpan(), StringComparison.OrdinalIgnoreCase)) {
				result = true;
			} else if (check.Equals("false".AsSpan(), StringComparison.OrdinalIgnoreCase) ||
					   check.Equals("f".AsSpan(), StringComparison.OrdinalIgnoreCase) ||
					   check.Equals("0".AsSpan(), StringComparison.OrdinalIgnoreCase) ||
					   check.Equals("no".AsSpan(), StringComparison.OrdinalIgnoreCase)) {
				result = false;
			} else {
				return false;
			}

			if (step != null) {
				fieldInfo.SetValue(step, result);
				return true;
			}
		} else {
			// A field of any other type throws instead of returning false.
			throw new NotImplementedException();
		}

		return true;
	}
}

public class NullStep : TopologyStep {
	public override bool IsNull() {
		return true;
	}
}

/// <summary>
/// Recipe names threshold, shorten and delaunay map to PostFaceFlip's degreeThreshold,
/// useFaceLength and useDelaunay.
/// </summary>
public class SwapEdgesStep : TopologyStep {
	public int threshold = -1;
	public bool delaunay = true;
	public bool shorten;

	public override bool Apply(SlidingMesh mesh, MeshRegionMetadata md, ProgressReporter reporter = null) {
		reporter ??= ProgressReporter.None();
		var worker = new PostFaceFlip(mesh) { degreeThreshold = threshold, useFaceLength = shorten, useDelaunay = delaunay };
		worker.Apply(reporter);
		return true;
	}
}

/// <summary>
/// scaled picks MeshScaledSmoother, with useArea as its area weighting, over MeshSmoother; count is
/// passed to Optimize; sliding picks movable nodes instead of internal ones.
/// </summary>
public class SmoothStep : TopologyStep {
	public int count = 10;
	public bool scaled = true;
	public bool useArea = true;
	public bool sliding = true;


	public override bool Apply(SlidingMesh mesh, MeshRegionMetadata md, ProgressReporter reporter = null) {
		if (scaled) {
			var worker = new MeshScaledSmoother(mesh, ActiveNodes(mesh));
			worker.weightByArea = useArea;
			worker.Optimize(count, reporter);
		} else {
			var worker = new MeshSmoother(mesh, ActiveNodes(mesh));
			worker.Optimize(count, reporter);
		}

		return true;
	}

	private IList<int> ActiveNodes(SlidingMesh mesh) {
		if (sliding) {
			return mesh.MovableNodes();
		}

		return mesh.InternalNodes();
	}
}

public class SmoothAnglesStep : TopologyStep {
	public int count = 10;

	public override bool Apply(SlidingMesh mesh, MeshRegionMetadata md, ProgressReporter reporter = null) {
		var worker = new MeshAngleSmoother(mesh, mesh.MovableNodes());
		worker.Optimize(count, reporter);
		return true;
	}
}

public class SplitStep : TopologyStep {
	public double threshold = 0.5;

	public override bool Apply(SlidingMesh mesh, MeshRegionMetadata md, ProgressReporter reporter = null) {
		var worker = new PostSplitQuads(mesh, threshold);
		worker.Apply(reporter);
		return true;
	}
}

/// <summary>
/// Unlike the other steps, returns the worker's own result from a single OptimizeOnce call.
/// </summary>
public class MergeFacesStep : TopologyStep {
	public override bool Apply(SlidingMesh mesh, MeshRegionMetadata md, ProgressReporter reporter = null) {
		var worker = new PostMergeFaces(mesh);
		return worker.OptimizeOnce();
	}
}

public class MergeStep : TopologyStep {
	public double threshold = 0.1;

	public override bool Apply(SlidingMesh mesh, MeshRegionMetadata md, ProgressReporter reporter = null) {
		reporter ??= ProgressReporter.None();
		var worker = new PostMergeTriangles(mesh, threshold);
		worker.Apply(reporter);
		return true;
	}
}

public class DistortStep : TopologyStep {
	public int count = 1;
	public double jitter = 0.25;
	public double nudgeConvex = -1;

	public override bool Apply(SlidingMesh mesh, MeshRegionMetadata md, ProgressReporter reporter = null) {
		reporter ??= ProgressReporter.None();
		var worker = new MeshUnsmoother(mesh, mesh.InternalNodes()) { jitter = jitter, nudgeConvex = nudgeConvex };
		worker.Optimize(count, reporter);
		return true;
	}
}

/// <summary>
/// Picks a fixed step sequence by patch type; other patch types do nothing and still return true,
/// and sub-step results are ignored. Each sub-step reporter comes from WithProgressModifier, the
/// first argument stepping by 100 divided by the sub-step count and that share as the second: 0 and
/// 50 with 0.5 for two steps, steps of 20 with 0.2 for five.
/// </summary>
public class DefaultStep : TopologyStep {
	public override bool Apply(SlidingMesh mesh, MeshRegionMetadata md, ProgressReporter reporter = null) {
		reporter ??= ProgressReporter.None();
		if (md.PatchType == PatchType.Quad) {
			var step = new SmoothStep { count = 10, sliding = false };
			step.Apply(mesh, md, reporter.WithProgressModifier(0, 0.5f));
			var step2 = new SplitStep { threshold = 0.75 };
			step2.Apply(mesh, md, reporter.WithProgressModifier(50, 0.5f));
		} else if (md.PatchType == PatchType.TrianglePaver) {
			var step1 = new SwapEdgesStep();
			step1.Apply(mesh, md, reporter.WithProgressModifier(0, 0.2f));
			var step = new SmoothStep { count = 10 };
			step.Apply(mesh, md, reporter.WithProgressModifier(20, 0.2f));
			var step2 = new MergeStep { threshold = 0 };
			step2.Apply(mesh, md, reporter.WithProgressModifier(40, 0.2f));
			var step3 = new SmoothStep { count = 10 };
			step3.Apply(mesh, md, reporter.WithProgressModifier(60, 0.2f));
			var step4 = new SplitStep { threshold = 0.1 };
			step4.Apply(mesh, md, reporter.WithProgressModifier(80, 0.2f));
		} else if (md.PatchType == PatchType.Cartesian) {
			var step1 = new SwapEdgesStep();
			step1.Apply(mesh, md, reporter.WithProgressModifier(0, 0.5f));
			var step2 = new MergeStep { threshold = 0.1 };
			step2.Apply(mesh, md, reporter.WithProgressModifier(50, 0.5f));
		}

		return true;
	}
}

public class TopologyRecipe : IStreamableObject {
	/// <summary>
	/// Static fields initialize in text order, so comparer must stay above the tables; otherwise
	/// the dictionaries would use ReadOnlyMemory's default equality (same object, offset and
	/// length) and no parsed name would match.
	/// </summary>
	private static  MemStringEqualityComparer comparer = new MemStringEqualityComparer();
	private static string commentString = "#";

	private static Dictionary<ReadOnlyMemory<char>, Type> _regionMethods = InitRegionMethods();
	/// <summary>
	/// Built by the same method as the region table, so both accept the same step names.
	/// </summary>
	private static Dictionary<ReadOnlyMemory<char>, Type> _globalMethods = InitGlobalMethods();

	private List<TopologyStep> _steps;
	private Dictionary<ReadOnlyMemory<char>, Type > _methods;
	public string Source { get; private set; }
	public bool Valid { get; private set; }
	private readonly bool _global;
	public IReadOnlyList<TopologyStep> Steps => _steps;
	/// <summary>
	/// Filled only by the TryParse overload that returns a recipe.
	/// </summary>
	public string ParseErrorMessage;

	/// <summary>
	/// Carries the parse through the ref-passed helpers. buff is the unread tail of Source; recipe
	/// null means validate only, so no steps are created or stored; the last LogError call wins.
	/// </summary>
	private ref struct ParseState {
		public ReadOnlyMemory<char> buff;
		public TopologyRecipe recipe;
		public string errorMessage;
		public string Source;
		private int errorLocation;
		private int errorLength;
		public bool global;
		public Dictionary<ReadOnlyMemory<char>, Type> methods;

		/// <summary>
		/// errorMessage starts empty, not null: TryParseTop compares it with "" and the validating
		/// TryParse reads its Length.
		/// </summary>
		public ParseState() {
			buff = default;
			recipe = null;
			Source = null;
			global = false;
			methods = null;
			errorMessage = "";
			errorLocation = 0;
			errorLength = 0;
		}

		public void LogError(string message) {
			errorMessage = message;
			errorLocation = currentPosition;
			// Excerpt length is capped at 8 and at the end of Source: at position 15 of a 20-char
			// source it covers 5 chars.
			errorLength = Math.Min(8, Source.Length - errorLocation);
		}

		public void LogError(string message, int location, int length = 8) {
			errorMessage = message;
			errorLocation = location;
			errorLength = Math.Min(length, Source.Length - location);
		}

		/// <summary>
		/// Derived from how much buffer remains: Source "Split()" with buff ")" gives 7 - 1 = 6.
		/// </summary>
		public int currentPosition => Source.Length - buff.Length;

		public ReadOnlyMemory<char> ErrorExcerpt() {
			return Source.AsMemory().Slice(errorLocation, errorLength);
		}

		public string FormattedError() {
			return errorMessage + " near " + ErrorExcerpt();
		}
	}


	/// <summary>
	/// Marks the recipe invalid without reparsing; the step list is left as it was.
	/// </summary>
	public void SetSource(string source) {
		Source = source;
		Valid = false;
	}

	public TopologyRecipe(bool global = false) {
		_steps = new List<TopologyStep>();
		Valid = false;
		Source = "";
		_global = global;
		if (_global) {
			_methods = _globalMethods;
		} else {
			_methods = _regionMethods;
		}
	}

	/// <summary>
	/// Reparses the read text into this recipe with the region step table (global false), setting
	/// Valid from the result.
	/// </summary>
	public void StreamIn(BinaryReader br) {
		Source = br.ReadStringA();
		ParseState parseState = new() { recipe = this, global = false, buff = Source.AsMemory(), Source = Source };
		parseState.recipe.Valid = TryParseTop(ref parseState);
	}

	/// <summary>
	/// Only the source text is stored; steps are rebuilt from it on read.
	/// </summary>
	public void StreamOut(BinaryWriter bw) {
		bw.WriteStringA(Source);
	}

	private enum ValueState {
		START = 0,
		UNSIGNED,
		FRACTION,
		ALPHANUM,
		SUCCESS,
		ERROR
	}

	private static Dictionary<ReadOnlyMemory<char>, Type> InitRegionMethods() {
		Dictionary<ReadOnlyMemory<char>, Type> methods = new(10, comparer);
		methods["SwapEdges".AsMemory()] = typeof(SwapEdgesStep);
		methods["Smooth".AsMemory()] = typeof(SmoothStep);
		methods["SmoothAngles".AsMemory()] = typeof(SmoothAnglesStep);
		methods["Distort".AsMemory()] = typeof(DistortStep);
		methods["Merge".AsMemory()] = typeof(MergeStep);
		methods["MergeFaces".AsMemory()] = typeof(MergeFacesStep);
		methods["Split".AsMemory()] = typeof(SplitStep);
		methods["Default".AsMemory()] = typeof(DefaultStep);
		return methods;
	}

	private static Dictionary<ReadOnlyMemory<char>, Type> InitGlobalMethods() {
		return InitRegionMethods();
	}

	/// <summary>
	/// The recipe is returned even on failure, holding the steps parsed before the error, with
	/// Valid false.
	/// </summary>
	public static bool TryParse(string input, out TopologyRecipe recipe, bool global = false) {
		ParseState parseState = new() { recipe = new TopologyRecipe(global) { Source = input }, global = global, buff = input.AsMemory(), Source = input };
		parseState.recipe.Valid = TryParseTop(ref parseState);
		recipe = parseState.recipe;
		if (parseState.errorMessage != null) {
			recipe.ParseErrorMessage = parseState.FormattedError();
		}

		return parseState.recipe.Valid;
	}

	/// <summary>
	/// Validation only: with recipe null no steps are built, and a logged error message also turns
	/// success into failure.
	/// </summary>
	public static bool TryParse(string input, out string errorMessage, bool global = false) {
		ParseState parseState = new() { recipe = null, global = global, buff = input.AsMemory(), Source = input };
		bool result = TryParseTop(ref parseState);
		result = result && parseState.errorMessage.Length == 0;
		if (result) {
			errorMessage = "";
		} else {
			errorMessage = parseState.FormattedError();
		}

		return result;
	}

	/// <summary>
	/// Succeeds only when the whole input is consumed; a ';' after a step is optional. If a step
	/// fails without logging, as at "5" in "Smooth() 5" where no identifier starts, the error
	/// becomes "Unrecognized trailing input" at that spot.
	/// </summary>
	private static bool TryParseTop(ref ParseState parseState) {
		if (parseState.global) {
			parseState.methods = _globalMethods;
		} else {
			parseState.methods = _regionMethods;
		}

		while (true) {
			SkipSpace(ref parseState);

			if (parseState.buff.Length == 0) {
				return true;
			}

			if (!TryParseStep(ref parseState)) {
				break;
			}

			TryParseChar(ref parseState, ';', false);
		}

		if (parseState.errorMessage == "") {
			parseState.LogError("Unrecognized trailing input");
		}

		return false;
	}

	/// <summary>
	/// Expects name, '(', parameters and ')'. Failures after the name, except a missing ')', rewind
	/// buff to the step's start so later errors point there.
	/// </summary>
	private static bool TryParseStep(ref ParseState parseState) {
		int startIndex = parseState.currentPosition;
		ReadOnlyMemory<char> buffStart = parseState.buff;
		if (!TryParseIdentifier(ref parseState, out ReadOnlyMemory<char> methodName, false)) {
			return false;
		}

		if (!parseState.methods.TryGetValue(methodName, out Type stepType)) {
			parseState.LogError("Unrecognized step name", startIndex, parseState.currentPosition - startIndex);
			parseState.buff = buffStart;
			return false;
		}

		if (!TryParseOpenParen(ref parseState)) {
			parseState.buff = buffStart;
			return false;
		}
		TopologyStep step = null;
		if (parseState.recipe != null) {
			// Created through the parameterless constructor and only when a recipe is being built;
			// in validation mode step stays null and TrySetParameter only checks the value.
			step = (TopologyStep)Activator.CreateInstance(stepType);
		}

		if (!TryParseParameterList(ref parseState, stepType, step)) {
			parseState.buff = buffStart;
			return false;
		}

		if (!TryParseCloseParen(ref parseState)) {
			return false;
		}

		parseState.recipe?._steps.Add(step);
		return true;
	}

	private static void SkipSpace(ref ParseState parseState) {
		// Trim leading whitespace
		parseState.buff = parseState.buff.TrimStart();

		// Skip leading comment lines (if any)
		while (parseState.buff.Span.StartsWith(commentString)) {

			// A comment runs to the first CR or LF; with neither, endIndex + 1 equals the length
			// and the rest of the buffer is dropped.
			int endIndex = parseState.buff.Span.IndexOfAny('\r', '\n');
			if (endIndex < 0) {
				endIndex = parseState.buff.Length - 1;
			}

			// Slice past the comment line
			parseState.buff = parseState.buff.Slice(endIndex + 1);

			// Trim again after comment line
			parseState.buff = parseState.buff.TrimStart();
		}
	}

	/// <summary>
	/// An identifier is a letter followed by letters or digits, using char's Unicode tests. With no
	/// match it returns an empty slice, leaves buff alone, and logs only when required.
	/// </summary>
	private static bool TryParseIdentifier(ref ParseState parseState, out ReadOnlyMemory<char> identifier, bool required) {
		SkipSpace(ref parseState);
		int intialPos = parseState.currentPosition;
		int i = 0;
		for (i = 0; i < parseState.buff.Length; i++) {
			char c = parseState.buff.Span[i];
			if (i == 0 && !char.IsLetter(c)) {
				break;
			}

			if (!char.IsLetterOrDigit(c)) {
				break;
			}
		}

		identifier = parseState.buff.Slice(0, i);
		if (i > 0) {
			parseState.buff = parseState.buff.Slice(i);
		}

		if (i > 0) {
			return true;
		}

		if (required) {
			parseState.LogError("Failed to parse identifier", intialPos, 8);
		}

		return false;
	}

	private static bool TryParseOpenParen(ref ParseState parseState) {
		return TryParseChar(ref parseState, '(');
	}

	private static bool TryParseCloseParen(ref ParseState parseState) {
		return TryParseChar(ref parseState, ')');
	}

	/// <summary>
	/// Skips whitespace and comments first, consumes c on a match, and logs the expected character
	/// only when required.
	/// </summary>
	private static bool TryParseChar(ref ParseState parseState, char c, bool required = true) {
		SkipSpace(ref parseState);
		if (parseState.buff.Length > 0) {
			if (parseState.buff.Span[0] == c) {
				parseState.buff = parseState.buff.Slice(1);
				return true;
			}
		}

		if (required) {
			parseState.LogError($"Expected '{c}'");
		}

		return false;
	}

	/// <summary>
	/// Comma-separated; if no parameter name can be read the list ends successfully, so "()" and a
	/// trailing comma as in "(count=1,)" are both accepted. A read name with a bad '=' or value
	/// fails. A name TrySetParameter rejects, including a known name whose value does not parse,
	/// rewinds to the parameter and logs "Unrecognized parameter name".
	/// </summary>
	private static bool TryParseParameterList(ref ParseState parseState, Type stepType, TopologyStep step) {
		do {
			ReadOnlyMemory<char> startBuff = parseState.buff;
			if (!TryParseParameter(ref parseState, out ReadOnlyMemory<char> paramName, out ReadOnlyMemory<char> paramValue)) {
				if (paramName.Length > 0) {
					return false;
				}
				break;
			}
			if (!TopologyStep.TrySetParameter(stepType, paramName, paramValue, step)) {
				parseState.buff = startBuff;
				parseState.LogError("Unrecognized parameter name", parseState.currentPosition, paramName.Length);
				return false;
			}
		} while (TryParseChar(ref parseState, ',', false));

		return true;
	}

	/// <summary>
	/// Reads name = value; a missing '=' is logged here, a bad value by TryParseValue.
	/// </summary>
	private static bool TryParseParameter(ref ParseState parseState, out ReadOnlyMemory<char> paramName, out ReadOnlyMemory<char> paramValue) {
		paramName = null;
		paramValue = null;

		if (!TryParseIdentifier(ref parseState, out paramName, false)) {
			return false;
		}

		if (!TryParseChar(ref parseState, '=')) {
			return false;
		}
		if (!TryParseValue(ref parseState, out paramValue)) {
			return false;
		}

		return true;
	}

	/// <summary>
	/// Scans a number (optional sign, digits, optional '.' and digits, at least one digit overall)
	/// or a word starting with an ASCII letter, returning it as text for TrySetParameter. Example
	/// "-2.5": START consumes '-', UNSIGNED reads 2, FRACTION reads ".5", count is 2, so the value
	/// is "-2.5"; a lone '.' or '-' ends in ERROR.
	/// </summary>
	private static bool TryParseValue(ref ParseState parseState, out ReadOnlyMemory<char> paramValue) {
		SkipSpace(ref parseState);
		ReadOnlyMemory<char> check = parseState.buff;
		int position = 0;
		ValueState state = ValueState.START;
		int count = 0;
		while (position < check.Length) {
			char c = check.Span[position];
			// SUCCESS and ERROR act only on the next iteration, which needs an unread character,
			// so a value reaching the very end of the input ends in "Expected a value".
			switch (state) {
				case ValueState.START:
					if (c == '-' || c == '+') {
						position++;
						state = ValueState.UNSIGNED;
					} else if (char.IsAsciiDigit(c)) {
						state = ValueState.UNSIGNED;
					} else if (c == '.') {
						state = ValueState.FRACTION;
					} else if (char.IsAsciiLetter(c)) {
						position++;
						state = ValueState.ALPHANUM;
					} else {
						state = ValueState.ERROR;
					}

					break;
				case ValueState.UNSIGNED:
					while (position < check.Length && char.IsAsciiDigit(check.Span[position])) {
						count++;
						position++;
					}

					state = ValueState.FRACTION;
					break;
				case ValueState.FRACTION:
					if (c == '.') {
						position++;
						while (position < check.Length && char.IsAsciiDigit(check.Span[position])) {
							count++;
							position++;
						}
					}
					if (count > 0) { // one digit before/after decimal point
						state = ValueState.SUCCESS;
					} else {
						state = ValueState.ERROR;
					}
					break;
				// Words such as true or yes take this path; letters and digits continue it.
				case ValueState.ALPHANUM:
					while (position < check.Length && char.IsAsciiLetterOrDigit(check.Span[position])) {
						position++;
					}

					state = ValueState.SUCCESS;
					break;
				case ValueState.SUCCESS:
					paramValue = check.Slice(0, position);
					parseState.buff = check.Slice(position);
					return true;
				case ValueState.ERROR:
					paramValue = "".AsMemory();
					parseState.LogError("Invalid value");
					return false;
			}
		}
		parseState.LogError("Expected a value");
		paramValue = "".AsMemory();
		return false;
	}
}
