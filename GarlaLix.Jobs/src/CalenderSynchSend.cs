/*
 * Calendar synchronisation process fixed to send items only, never receiving.
 */
namespace GarlaLix.Jobs
{

    public class CalenderSynchSend : CalenderSynch
    {

        public CalenderSynchSend() : base(true, false)
        {
        }
    }
}
