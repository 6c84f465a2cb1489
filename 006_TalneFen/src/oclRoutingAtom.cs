/*
 * Immutable record tying a recipient to one routing text plus two flags, forward-all and
 * for-envelope; the constructor fixes all four values and they are exposed only through read-only
 * properties.
 */
namespace TalneFen
{
    public class oclRoutingAtom
    {
        //-----------------------------------------------------------------------------------

        public oclRoutingAtom(oclRecipient oRecipient, string strAtom, bool fForwardAll, bool fForEnvelope)
        {
            PRecipient = oRecipient;
            PAtom = strAtom;
            PfForwardAll = fForwardAll;
            PfForEnvelope = fForEnvelope;
        }


        public string PAtom { get; private set; }
        public bool PfForEnvelope { get; private set; }
        public bool PfForwardAll { get; private set; }

        public oclRecipient PRecipient { get; private set; }

    }
}
