/*
 * Immutable record pairing a display name with an address, an envelope header kind and a take
 * flag; the constructor sets all four values once and they are read-only afterwards.
 */
namespace TalneFen
{
   //-----------------------------------------------------------------------------------

   class oclDest
   {
      public oclDest(string strHuman, string strAddress, oclEnvelopeHeader.Header enumHead, bool fTakeIt)
      {
         PstrHuman=strHuman;
         PstrAddress=strAddress; 
         PenumHead=enumHead;
         PfTakeIt=fTakeIt;
      }

      public string PstrHuman { get; private set; }
      public string PstrAddress { get; private set; }
      public oclEnvelopeHeader.Header PenumHead { get; private set; }
      public bool PfTakeIt { get; private set; }
   }
}
