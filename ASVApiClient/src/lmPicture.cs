/*
 * Shape that CheckApiAlive deserializes from the InvImage response.
 */
namespace ASVApiClient
{
    public class lmPicture
    {
        public int id { get; set; }
        public byte[] picture { get; set; }
        public string  isbn { get; set; }
    }
}
