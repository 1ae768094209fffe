/*
 * Calendar synchronisation process fixed to receive items only, never sending.
 */
namespace GarlaLix.Jobs
{

    public class CalenderSynchReceive : CalenderSynch
    {

        public CalenderSynchReceive() : base(false, true)
        {
        }
    }
}
