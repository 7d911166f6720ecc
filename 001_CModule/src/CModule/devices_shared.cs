/*
 * Holds process-wide static objects: the shared TCVIOACCESS_COM instance and busy flags for the
 * card, Virdi and CSC device libraries.
 */
using CModule.CVIOACCESS_COM;
using CModule.APIMonitoringCOM;

namespace CModule
{
    public class devices_shared
    {
        /******** CVIOACCESS_COM *********/
        public static bool occupato_CV = false;
        public static TCVIOACCESS_COM CV = new TCVIOACCESS_COM();

        /******** VIRDI LIB ********/
        public static bool occupato_VC = false;
        public static APIMonitoringCOM_1CLS VC = null;

        /******** CSC ********/
        public static bool occupato_CSC = false;

    }
}
