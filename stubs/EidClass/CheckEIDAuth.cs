// Stand-in for EidClass.dll (class EidClass.CheckEIDAuth): the authorisation check that an
// encrypted PUBLIC article database asks for. No authorisation service can be had here, so the
// check always refuses, with a message the caller shows.
namespace EidClass
{
    public class CheckEIDAuth
    {
        public string FileName { get; set; }
        public string ProductID { get; set; }
        public string Caller { get; set; }

        /// <summary>"YES" would open the database; this stand-in never grants it.</summary>
        public string CheckAuth() => "No EID authorisation service is available on this machine for " + FileName + ".";
    }
}
