/*
 * Tests the reference analyzer end to end by running its compiled program under mono from a fresh
 * temporary folder. Each test can compile a small RunScenario.exe two folders above that folder,
 * where the program's fixed relative path looks. The test types an answer on standard input and
 * then checks the printed tree, the Results.xml file, or the fatal message.
 */
using System;
using System.CodeDom.Compiler;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Xunit;

public class AssemblyRefsTests
{
	// Runs AssemblyRefs.exe as a user does, in a folder two levels below the target program.
	static string Run(string work, string answer)
	{
		var psi = new ProcessStartInfo("mono", "\"" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AssemblyRefs.exe") + "\"")
		{ WorkingDirectory = work, UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true };
		// MONO_IOMAP=all lets mono accept the backslash separators in the program's relative
		// target path.
		psi.EnvironmentVariables["MONO_IOMAP"] = "all";
		using (var p = Process.Start(psi))
		{
			p.StandardInput.WriteLine(answer);
			p.StandardInput.Close();
			// Reading all output before WaitForExit keeps the child from blocking on a full output
			// pipe.
			string output = p.StandardOutput.ReadToEnd();
			p.WaitForExit();
			return output;
		}
	}

	// Makes root/RunScenario.exe (a program that uses System.Xml) when withTarget, and returns root/a/b.
	static string Layout(bool withTarget)
	{
		string root = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
		string work = Directory.CreateDirectory(Path.Combine(root, "a", "b")).FullName;
		if (withTarget)
		{
			// Referencing System.Xml.dll gives the target System.Xml as a direct reference, next
			// to mscorlib.
			var options = new CompilerParameters(new[] { "System.Xml.dll" }, Path.Combine(root, "RunScenario.exe"), false) { GenerateExecutable = true };
			var result = CodeDomProvider.CreateProvider("CSharp").CompileAssemblyFromSource(options,
				"class P { static void Main() { new System.Xml.XmlDocument(); } }");
			Assert.False(result.Errors.HasErrors);
		}
		return work;
	}

	static string[] TextTree(string output)
	{
		// The offset of 29 is the length of "Displaying as text to screen\n", so the slice starts
		// just after that marker. Removing empty entries drops the blank line that follows the
		// marker.
		int start = output.IndexOf("Displaying as text to screen\n") + 29;
		return output.Substring(start, output.IndexOf("\nDone") - start).Split(new[] { '\n' }, StringSplitOptions.RemoveEmptyEntries);
	}

	[Fact]
	public void TextListsTargetAndReferencesNested()
	{
		string[] lines = TextTree(Run(Layout(true), "t"));
		Assert.StartsWith("RunScenario, Version=", lines[0]);
		Assert.Contains("  mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089", lines);
		int xml = Array.FindIndex(lines, l => l.StartsWith("  System.Xml, Version="));
		Assert.True(xml > 0);
		// The line after System.Xml must be deeper, so this relies on System.Xml reaching at least
		// one library not already listed.
		Assert.StartsWith("    ", lines[xml + 1]);
		// mscorlib is reached from many libraries but must be listed only once.
		Assert.Single(lines, l => l.TrimStart().StartsWith("mscorlib,"));
	}

	[Fact]
	public void XmlWritesTheSameTreeNested()
	{
		string work = Layout(true);
		string[] text = TextTree(Run(work, "t"));
		Assert.Contains("Saving to XML file Results.xml", Run(work, "x"));
		var root = XDocument.Load(Path.Combine(work, "Results.xml")).Root;
		Assert.Equal("Assemblies", root.Name.LocalName);
		Assert.Single(root.Elements());
		// Each Assembly element is turned back into an indented line, with two spaces per Assembly
		// ancestor. This must match the text output line for line.
		var flattened = root.Descendants("Assembly").Select(e =>
			new string(' ', 2 * e.Ancestors("Assembly").Count()) + (string)e.Attribute("Name"));
		Assert.Equal(text, flattened.ToArray());
	}

	[Fact]
	public void OtherAnswerWritesNothingAndMissingTargetIsFatal()
	{
		string work = Layout(true);
		// "q" matches neither option, so no file may be written.
		string output = Run(work, "q");
		Assert.Contains("\nDone", output);
		Assert.False(File.Exists(Path.Combine(work, "Results.xml")));
		Assert.Contains("Fatal: ", Run(Layout(false), "t"));
	}
}
