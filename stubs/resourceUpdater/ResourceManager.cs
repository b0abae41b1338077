// Stand-in for the COM resource updater (ProgId resourceUpdater.resourceManager) that writes string
// resources into a resource DLL. No Win32 resource writer exists here: each string it is given is
// recorded for that DLL in "<dll>.strings" (lines "id<TAB>lcid<TAB>value"), the same id and lcid replaced.
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;

namespace resourceUpdater
{
    public interface resourceManager
    {
        bool StringResourceModify(string resourceDLL, int resourceId, string resourceValue, int LCID);
    }

    [ProgId("resourceUpdater.resourceManager")]
    public class resourceManagerClass : resourceManager
    {
        public bool StringResourceModify(string resourceDLL, int resourceId, string resourceValue, int LCID)
        {
            if (!File.Exists(resourceDLL)) return false;
            string record = resourceDLL + ".strings";
            string key = resourceId + "\t" + LCID + "\t";
            List<string> lines = File.Exists(record) ? File.ReadAllLines(record).Where(l => !l.StartsWith(key)).ToList() : new List<string>();
            lines.Add(key + resourceValue);
            File.WriteAllLines(record, lines);
            return true;
        }
    }
}
