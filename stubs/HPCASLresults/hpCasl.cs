// Stand-in for the BIOS (firmware) access library: Command.Get(name) answers from the machine
// description (WMI_MACHINE), section [hpCasl], line "<name>=<return code>[,<data>]"; a name the
// description lacks is UNSUPPORTED_OPERATION.
using System;
using System.IO;

namespace HPCASLresults
{
    public static class hpCasl
    {
        public enum enReturnCode { e_OK, e_BAD_PARAMS, UNSUPPORTED_OPERATION, e_FAILED }

        public static class Command
        {
            public static enReturnCode Get(string name, out object data)
            {
                data = null;
                string file = Environment.GetEnvironmentVariable("WMI_MACHINE");
                if (string.IsNullOrEmpty(name)) return enReturnCode.e_BAD_PARAMS;
                if (string.IsNullOrEmpty(file) || !File.Exists(file)) return enReturnCode.UNSUPPORTED_OPERATION;
                bool inSection = false;
                foreach (string raw in File.ReadAllLines(file))
                {
                    string line = raw.Trim();
                    if (line.StartsWith("[")) { inSection = line == "[hpCasl]"; continue; }
                    if (!inSection || !line.StartsWith(name + "=")) continue;
                    string[] answer = line.Substring(name.Length + 1).Split(new[] { ',' }, 2);
                    if (answer.Length > 1) data = answer[1];
                    return (enReturnCode)Enum.Parse(typeof(enReturnCode), answer[0]);
                }
                return enReturnCode.UNSUPPORTED_OPERATION;
            }
        }
    }
}
