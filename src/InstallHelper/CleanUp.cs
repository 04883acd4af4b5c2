/*
 * Uninstall custom action that recursively deletes the agent's install folder, whose path comes
 * from the action's data, then removes the agent's registry tree under HKLM. If either step
 * throws, it logs the exception and returns Failure, skipping whatever remains.
 */
using System.IO;
using Microsoft.Deployment.WindowsInstaller;
using System.Windows.Forms;
using Microsoft.Win32;

namespace InstallHelper
{
    public class CleanUp
    {
        const string RegistryRoot = @"Software\Talvivel\InfoStage\Agent";

        [CustomAction]
        public static ActionResult UninstallCleanup(Session session)
        {
            session.Log("Begin UninstallCleanup");

            try
            {
                string installdir = session.CustomActionData["AGENTDIR"];

                // A missing folder throws here, so the registry step never runs.
                Directory.Delete(installdir, true);
            }
            catch (System.Exception e)
            {
                session.Log("Exception: \n{0}\n", e.ToString());
                return ActionResult.Failure;
            }

            try
            {
                // Passing false means an absent key is not an error.
                Registry.LocalMachine.DeleteSubKeyTree(RegistryRoot, false);
            }
            catch (System.Exception e)
            {
                session.Log("Exception: \n{0}\n", e.ToString());
                return ActionResult.Failure;
            }

            session.Log("End UninstallCleanup");
            return ActionResult.Success;
        }
    }
}
