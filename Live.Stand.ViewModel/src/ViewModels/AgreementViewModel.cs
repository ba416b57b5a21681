using Live.Stand.Common;

namespace Live.Stand.ViewModel.ViewModels
{
    /// <summary>
    /// Backs the agreement window that WindowManagerWpf holds.
    /// </summary>
    public class AgreementViewModel : InpcBaseClass
    {
    }
}
