/*
 * Configures ELMAH error logging by adding web.config fixups, with one constructor per storage
 * mode. The first logs to XML files in a folder, which is created first. The second logs to SQL
 * Server through an ElmahErrorLog connection string built from the database settings. Both
 * constructors set the same errorLog attributes and pass null for those the chosen mode does not
 * use.
 */
using System;
using System.Collections;
using ElviRa.Setup.Install;
using ElviRa.Setup.Utility;
using System.ComponentModel;

namespace Setup.Actions
{
	public class InstallElmah : InstallSequence
	{
		public override string Description { get { return "Configure Logging"; } }

		public InstallElmah(IDictionary webconfigfixups, String webApp, String exceptionsFolder)
		{
			// The folder step is queued before the fixups point logPath at exceptionsFolder.
			Add(new EnsureFolder(exceptionsFolder));

			webconfigfixups.Add(@"/configuration/elmah/errorLog/@configSource", null);
			webconfigfixups.Add(@"/configuration/elmah/errorLog/@applicationName", webApp);
			webconfigfixups.Add(@"/configuration/elmah/errorLog/@type", @"Elmah.XmlFileErrorLog, Elmah");
			webconfigfixups.Add(@"/configuration/elmah/errorLog/@logPath", exceptionsFolder);
			webconfigfixups.Add(@"/configuration/elmah/errorLog/@connectionStringName", null);
			webconfigfixups.Add(@"/configuration/connectionStrings/add[@name='ElmahErrorLog']", null);
		}

		public InstallElmah(IDictionary webconfigfixups, String webApp, String dbServer, String dbName, String dbUserName, String dbPassword)
        {
            // The connection string is built from the same server, database and credentials, and
            // it is written to the ElmahErrorLog entry that connectionStringName names below.
            string connectionString = Database.BuildConnectionString("ElviRa", webApp, dbServer, dbName, dbUserName, dbPassword);

            webconfigfixups.Add(@"/configuration/elmah/errorLog/@configSource", null);
			webconfigfixups.Add(@"/configuration/elmah/errorLog/@applicationName", webApp);
			webconfigfixups.Add(@"/configuration/elmah/errorLog/@type", @"Elmah.SqlErrorLog, Elmah");
			webconfigfixups.Add(@"/configuration/elmah/errorLog/@logPath", null);
			webconfigfixups.Add(@"/configuration/elmah/errorLog/@connectionStringName", "ElmahErrorLog");
			webconfigfixups.Add(@"/configuration/connectionStrings/add[@name='ElmahErrorLog']/@connectionString", connectionString);
        }
	}
}
