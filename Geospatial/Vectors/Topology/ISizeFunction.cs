/*
 * Size function choices for topology. EnumMember values fix the serialized text, such as
 * "Count-Bias" for CountWithBias, while display names show Constant as "Size".
 */
using Geospatial.IO;
using Geospatial.Rasters;

namespace Geospatial.Vectors.Topology {
	public enum LinearSizeFunction {
		[Utility.Attributes.EnumDisplayName("Size")]
		[System.Runtime.Serialization.EnumMember(Value = "Constant")]
		Constant,
		[Utility.Attributes.EnumDisplayName("Count")]
		[System.Runtime.Serialization.EnumMember(Value = "Count-Bias")]
		CountWithBias
	}
	public enum SizeFunction {
		[System.Runtime.Serialization.EnumMember(Value = "Constant")]
		Constant,
		[System.Runtime.Serialization.EnumMember(Value = "TIN")]
		Tin
	}
}
