// Stand-in for System.EnterpriseServices.Internal.Publish (GacInstall, GacRemove): Mono's own
// class throws NotImplementedException in its constructor. Here Mono's gacutil installs into and
// removes from Mono's global assembly cache (/usr/lib/mono/gac; root only).
using System;
using System.Diagnostics;
using System.Reflection;

namespace System.EnterpriseServices.Internal
{
    public class Publish
    {
        public void GacInstall(string AssemblyPath)
        {
            Gacutil("-i \"" + AssemblyPath + "\"");
        }

        // gacutil -u 取程序集的显示名 (名称, 版本, 区域, 公钥标记)
        public void GacRemove(string AssemblyPath)
        {
            Gacutil("-u \"" + AssemblyName.GetAssemblyName(AssemblyPath).FullName + "\"");
        }

        private static void Gacutil(string arguments)
        {
            ProcessStartInfo si = new ProcessStartInfo("gacutil", arguments);
            si.UseShellExecute = false;
            si.RedirectStandardOutput = true;
            using (Process p = Process.Start(si))
            {
                string output = p.StandardOutput.ReadToEnd();
                p.WaitForExit();
                if (p.ExitCode != 0) throw new InvalidOperationException(output.Trim());
            }
        }
    }
}
