using System.ServiceProcess;

namespace gecko.DbBatch
{
	static class Program
	{
		/// <summary>
		/// Der Haupteinstiegspunkt für die Anwendung.
		/// </summary>
		static void Main()
		{
			ServiceBase[] ServicesToRun;
			ServicesToRun = new ServiceBase[] 
			{ 
				new DbBatch() 
			};
			ServiceBase.Run(ServicesToRun);
		}
	}
}
