/*
 * Installs or removes assemblies in the global assembly cache through the EnterpriseServices
 * Publish helper. Main picks the action from the first argument, accepting a backslash, slash or
 * dash before i or u, and passes the whole array on. Each worker starts at index 1 to skip that
 * switch. Each failing path is reported to the console and the loop continues.
 */
using System;
using System.IO;
using System.Reflection;
namespace AseGacUtility
{
internal class AseGacInstall
{

	private static int AseInstall(string[] args)
	{
		System.EnterpriseServices.Internal.Publish ObjPubish;
		ObjPubish= new System.EnterpriseServices.Internal.Publish();
		Assembly assembly = null;
		AssemblyName assemblyName = null;  
		
		
		for (int i = 1; i<args.Length;i++)
		{
			try
			{
				string strAbsolutePath = args[i];
			
				if(strAbsolutePath == null || !File.Exists(strAbsolutePath))
				{
						throw new Exception("Can not find path "); 

				}
				assembly = Assembly.LoadFrom(strAbsolutePath);
				assemblyName = assembly.GetName();
				// A null or empty public key token means the assembly has no strong name, so it is
				// rejected before GacInstall is called.
				byte[] b = assemblyName.GetPublicKeyToken();
				if( (b == null) || (b.Length == 0)) 
				{
					throw new Exception("Attempt to install an assembly without a strong name."); 
				}
				ObjPubish.GacInstall(strAbsolutePath); 
			}
			catch (Exception e)
			{
				string s=e.Message;
				Console.WriteLine("Error installing {0} to gac: {1}",args[i],s);
				
			}
		}
		  
		// Returns 1 even when some paths failed, so the exit code shows no error.
		return 1;
	}
	
	private static int AseUnInstall(string[] args)
	{
		System.EnterpriseServices.Internal.Publish ObjPubish=
			new System.EnterpriseServices.Internal.Publish();
		string strAbsolutePath =
			null;
	
		for (int i=1; i<args.Length ; i++  )
		{
			try
			{
				strAbsolutePath = args[i];
				ObjPubish.GacRemove(strAbsolutePath);
			}
			catch (Exception e) 
			{
				string s=e.Message;
				Console.WriteLine("Error removing {0} from gac: {1}",strAbsolutePath,s);
			}
		}
		
		return 1;
	}
	[STAThread]
	private static int Main(string[] args)
	{
		
		if(args.Length > 0 && (args[0]=="\\i" || args[0]=="/i" || args[0]=="-i"))
		{
			return AseInstall(args);
		}
		else if(args.Length > 0 && (args[0]=="\\u" || args[0]=="/u" || args[0]=="-u"))
		{
			return AseUnInstall(args);
		}
		else
		{

			Console.WriteLine("Usage:\n");
			Console.WriteLine("AseGacUtil" + " /i assembly assembly2 assembly3 ... - install the specified assemblies in the gac.\n");
			Console.WriteLine("AseGacUtil" + " /u assembly assembly2 assembly3 ... - uninstall the specified assemblies in the gac.\n");

			return 1;
		}

	}
}
}
