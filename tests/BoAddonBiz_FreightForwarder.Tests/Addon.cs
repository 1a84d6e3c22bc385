using System;
using System.Diagnostics;
using System.IO;
using System.Xml;
using SqlServer;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

/// <summary>
/// The add-on started as the README starts it: a start folder holding the add-on and the module, a new
/// company database with the module's schema installed by Transform, and the client's commands on
/// standard input.
/// </summary>
public static class Addon
{
    static readonly string Bin = AppDomain.CurrentDomain.BaseDirectory;
    static readonly string Folder = Path.Combine(Path.GetTempPath(), "addon" + Guid.NewGuid().ToString("N"));
    static readonly string Database = Path.Combine(Folder, "company.db");
    static readonly string Schema = Path.Combine(Folder, "schema.db");

    /// <summary>
    /// Runs the add-on on a new company database with the schema and these commands; returns its output.
    /// </summary>
    public static string Start(params string[] commands)
    {
        return StartWith(null, commands);
    }

    /// <summary>
    /// The same, on a database that also holds the rows this SQL adds (the company's own data a job needs).
    /// </summary>
    public static string StartWith(string seed, params string[] commands)
    {
        if (!File.Exists(Schema))
            Install();
        foreach (string file in Directory.GetFiles(Folder, "company.db*"))
            File.Delete(file);
        File.Copy(Schema, Database);
        if (seed != null)
            Execute(Database, seed);
        return Run("SAPBoAddon.exe", "ClientConnection", string.Join("\n", commands) + "\n");
    }

    public static object Value(string sql)
    {
        return Execute(Database, sql);
    }

    /// <summary>
    /// Adds the company's master data that no screen of the module keeps (airlines, partners) to the database
    /// that every start copies.
    /// </summary>
    public static void Seed(string sql)
    {
        if (!File.Exists(Schema))
            Install();
        Execute(Schema, sql);
    }

    static object Execute(string database, string sql)
    {
        using (SqlServerConnection connection = new SqlServerConnection("Data Source=" + database))
        {
            connection.Open();
            var command = connection.CreateCommand();
            command.CommandText = sql;
            return command.ExecuteScalar();
        }
    }

    static void Install()
    {
        foreach (string file in Directory.GetFiles(Bin, "*", SearchOption.AllDirectories))
        {
            string copy = Path.Combine(Folder, file.Substring(Bin.Length).TrimStart(Path.DirectorySeparatorChar));
            Directory.CreateDirectory(Path.GetDirectoryName(copy));
            File.Copy(file, copy);
        }
        foreach (string config in new[] { "SAPBoAddon.exe.config", "Transform.exe.config" })
        {
            XmlDocument xml = new XmlDocument();
            xml.Load(Path.Combine(Folder, config));
            ((XmlElement)xml.SelectSingleNode("//appSettings/add[@key='CompanyDatabase']")).SetAttribute("value", Database);
            xml.Save(Path.Combine(Folder, config));
        }
        string schema = Path.GetFullPath(Path.Combine(Bin, "../../../../../001_BoAddonBizFreightForwarder/src/BoAddonBiz_FreightForwarder/Schema"));
        foreach (string job in new[] { "tables Tables.xml", "objects Objects.xml", "procedures Procedures.sql" })
        {
            string[] words = job.Split(' ');
            Run("Transform.exe", words[0] + " \"" + Path.Combine(schema, words[1]) + "\"", "");
        }
        File.Copy(Database, Schema);
    }

    static string Run(string program, string arguments, string input)
    {
        ProcessStartInfo start = new ProcessStartInfo("mono", "\"" + Path.Combine(Folder, program) + "\" " + arguments);
        start.WorkingDirectory = Folder;
        start.UseShellExecute = false;
        start.RedirectStandardInput = true;
        start.RedirectStandardOutput = true;
        start.RedirectStandardError = true;
        start.EnvironmentVariables["MONO_IOMAP"] = "all";
        using (Process process = Process.Start(start))
        {
            var errors = process.StandardError.ReadToEndAsync();
            process.StandardInput.Write(input);
            process.StandardInput.Close();
            string output = process.StandardOutput.ReadToEnd();
            if (!process.WaitForExit(120000))
            {
                process.Kill();
                throw new TimeoutException(program + " did not end:\n" + output);
            }
            return output + errors.Result;
        }
    }
}
