// Stand-in for IntelHexFormatReader.Model.IntelHexRecord (the IntelHexFormatReader package is not
// served here): one record of an Intel HEX file, with the members that IntelHexRecordExtension reads.
namespace IntelHexFormatReader.Model
{
    public enum RecordType
    {
        Data = 0,
        EndOfFile = 1,
        ExtendedSegmentAddress = 2,
        StartSegmentAddress = 3,
        ExtendedLinearAddress = 4,
        StartLinearAddress = 5
    }

    public class IntelHexRecord
    {
        public int ByteCount { get; set; }

        public int Address { get; set; }

        public RecordType RecordType { get; set; }

        public byte[] Bytes { get; set; }

        public int CheckSum { get; set; }
    }
}
