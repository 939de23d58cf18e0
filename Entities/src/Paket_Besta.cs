/*
 * Links two string ids, BestaId and PaketId, with an integer sort position.
 */
namespace Entities
{
    public class Paket_Besta
    {
        string _BestaId;
        string _PaketId;
        public string BestaId { get => _BestaId; set => _BestaId = value; }
        public string PaketId { get => _PaketId; set => _PaketId = value; }
        public int Sort { get; set; }
    }
}
