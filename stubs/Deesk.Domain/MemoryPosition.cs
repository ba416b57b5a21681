// Stand-in for Deesk.Domain.Entities.MemoryPosition (the deeSK service's domain library is not to
// be had): one memory position of a user's desk, as SettingsViewModel fills it and DeeskManager
// sends it to the service.
namespace Deesk.Domain.Entities
{
    public class MemoryPosition
    {
        /// <summary>
        /// The service numbers positions from 1 (1 sit, 2 stand).
        /// </summary>
        public int Index { get; set; }

        public int HeightInCentimeter { get; set; }
    }
}
