using System;
using System.Runtime.CompilerServices;
using SelleVex;

//This is the entry point from PCL2 and ends with the WinForms/WPF/Xamarin.Forms/... application (defined using the platform library dll dependencies)
namespace PCL2PlatformLibrary
{
    public class PlatformFetcher
    {
        //Propertys// 
        public IBaseFunctionality FetchPlatformUnique
        {
            get
            {
                // Each read of this property creates a new instance, so callers do not share one
                // object.
                IBaseFunctionality platform = CreatePlatformObject();
                if (platform != null)
                {
                    return platform;
                }
                else
                {
                    // Reached only if creation returns null; here creation always constructs a new
                    // object, so this branch does not run as the code stands.
                    throw new NotImplementedException("The platform dependent version was not linked in!");
                }
            }
        }

        //Methodes//
        private static IBaseFunctionality CreatePlatformObject()
        {
            return new PCL2PlatformWindows.BaseFunctionality();
        }
    }
}
