// Stand-in for Stimulsoft.Base.StiLicense (Stimulsoft.Base.dll): holds the key that the code hands
// to the report library. The key is kept as given and checked against nothing.
namespace Stimulsoft.Base
{
    public static class StiLicense
    {
        public static string Key { get; set; }
    }
}
