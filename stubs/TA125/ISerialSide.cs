// TA125 stand-in: one bus protocol on the serial side (pseudo-terminal).
namespace TA125
{
    public interface ISerialSide
    {
        // Fed each chunk of bytes as it arrives (a frame may be split over chunks, or several may come in one:
        // the side buffers); returns the bytes to write back (an empty array for none).
        byte[] Receive(byte[] chunk);
    }
}
