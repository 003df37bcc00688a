/*
 * Defines two error message classes, one for a missing dataset and one for a dataset with the
 * wrong rank. Each has a helper that fills the message template from file and dataset details.
 */
using Utility.Logging;

namespace H5Assist;

public partial class H5Reader
{
    /// <summary>The messages a reader's callers report about datasets they cannot use.</summary>
    public static class MessageCodes
    {
        public static readonly MessageClass DatasetNotFound = new("H5_DatasetNotFound", MessageSeverity.Error,
            "{FileName} has no dataset {DatasetName}.");

        public static readonly MessageClass DatasetIncorrectRank = new("H5_DatasetIncorrectRank", MessageSeverity.Error,
            "{DatasetName} in {FileName} has {ActualRank} dimensions; {ExpectedRank} were expected.");

        public static Message GetDatasetNotFound(string filename, string datasetName) =>
            DatasetNotFound.Create(filename, datasetName);

        /// <summary>
        /// The arguments are passed in the order their placeholders appear in the template
        /// (dataset, file, actual, expected), not in this method's parameter order.
        /// </summary>
        public static Message GetDatasetIncorrectRank(string filename, string datasetName, int expectedRank, int actualRank) =>
            DatasetIncorrectRank.Create(datasetName, filename, actualRank, expectedRank);
    }
}
