/*
 * Joins path pieces with forward slashes, treating every forward slash and every pair of
 * backslashes in the inputs as a separator and dropping empty pieces.
 */
using System.Text.RegularExpressions;

namespace IXVEVO.ActiveCheckLocalMode.ServiceFacade
{
    public class PathHelper
    {
        public static string Combine(params string[] list)
        {
            // A path that starts at the root ("/…") keeps its leading separator.
            string result = (list != null && list.Length > 0 && list[0] != null && list[0].StartsWith("/")) ? "/" : "";
            // The capture groups make Split return the separators too, which the check below
            // discards along with empty strings; a single backslash is not a separator and stays
            // inside its piece.
            string reg = @"(\\\\)|(/)";
            bool isFirst = true;
            Regex re = new Regex(reg);
            if (null != list)
            {
                for (int i = 0; i < list.Length; i++)
                {
                    string path = list[i];
                    if (!string.IsNullOrEmpty(path))
                    {
                        string[] array = re.Split(path);
                        foreach (string tmp in array)
                        {
                            if ((string.Compare(tmp, @"\\") != 0) && (string.Compare(tmp, "/") != 0) && !string.IsNullOrEmpty(tmp))
                            {
                                // Only the first kept piece goes in without a slash, so
                                // ("/opt/app/", "bin") gives /opt/app/bin and (null, "a", "")
                                // gives a.
                                if (isFirst)
                                {
                                    result += tmp;
                                    isFirst = false;
                                }
                                else
                                {
                                    result += "/" + tmp;
                                }
                            }
                        }
                    }
                }
            }
            return result;
        }
    }
}
