/*
 * Loads a program file from a fixed relative path and walks its references depth-first with a
 * stack, recording each reached library once as a name plus nesting level in a flat list. The XML
 * writer rebuilds nesting from that flat list by comparing each entry's level with the next one's.
 * The text option prints the same list, indented two spaces per level. Both outputs depend
 * on the list being in depth-first order, where an entry's children follow it directly at its
 * level plus one.
 */
using System;
using System.Collections;
using System.Reflection;
using System.Xml;
using System.Text;

namespace AssemblyRefs
{
	class ReferenceAnalyzer
	{
		[STAThread]
		static void Main(string[] args)
		{
			try 
			{
				Console.WriteLine("\nStart Assembly reference analysis");
                string targetAssemblyPath = @"..\..\RunScenario.exe";
                Console.WriteLine("\nTarget assembly:  RunScenario.exe");

                Console.Write("Output to screen as text (t) or save as XML (x)? ");
                string op = Console.ReadLine();
				// Any answer other than exactly "t" or "x" writes nothing and still prints Done.
				if (op == "t") 
				{
					Console.WriteLine("Displaying as text to screen\n");
					DisplayReferencedAssembliesAsText(targetAssemblyPath);
				}
				else if (op == "x") 
				{
					Console.WriteLine("Saving to XML file Results.xml");
					SaveReferencedAssembliesAsXML(targetAssemblyPath, "Results.xml");
				}

				Console.WriteLine("\nDone");
			}
			catch(Exception ex) 
			{
				// A library that cannot be loaded anywhere in the walk ends the whole run here,
				// with only its message shown.
				Console.WriteLine("Fatal: " + ex.Message);
			}
		}

		// Get information for each referenced assembly and store in an ArrayList; 
		// starts with the target assembly and recursively finds directly and indirectly
		// referenced assemblies.
		static private ArrayList StoreAssemblyReferenceInfo(string targetAssemblyPath) 
		{
			ArrayList uniqueAssemblies = new ArrayList(); 
				// contains the name of unique assemblies
			ArrayList refAssemblyInfo = new ArrayList(); 
				// information about directly and indirectly referenced assemblies
			Stack assemblies = new Stack(); 
				// unreviewed directly and indirectly referenced assemblies
			Info asmInfo = null;
			int level = 0;
				// level of dependencey; exe/dll is level 0; directly referenced
				// assemblies are level 1, and so on.

			// Record information about the target assembly
			Assembly targetAssembly = Assembly.LoadFrom(targetAssemblyPath);
			asmInfo = new Info(targetAssembly.ToString(), level);
			refAssemblyInfo.Add(asmInfo);

            // Place the assemblies referenced by the target assembly on the stack
            AssemblyName[] asmRefs = targetAssembly.GetReferencedAssemblies();
            level++;
            // Pushing in reverse puts the first reference on top of the stack, so references are
            // popped and listed in their declared order.
            for (int i = asmRefs.Length-1; i >= 0 ; i--)
			{
                // Seeding the unique list with every direct reference means a later indirect
                // reference to one of them is skipped, so each stays at level 1.
                uniqueAssemblies.Add(asmRefs[i].ToString()); 
					// directly referenced assemblies are unique at this point
				asmInfo = new Info(asmRefs[i].ToString(), level);
				assemblies.Push(asmInfo);
			}

            // For each assembly remove it from the stack and find out if it references 
			// any other assemblies; record information about directly and indirectly 
			// referenced assemblies.
            while (assemblies.Count > 0)
            {
				asmInfo = (Info) assemblies.Pop();
				refAssemblyInfo.Add(asmInfo);

                // The child level comes from the popped entry, not the running counter, because
                // popped entries can sit at any depth.
                level = asmInfo.level + 1;
                Assembly a = Assembly.Load(asmInfo.name);
                AssemblyName[] refAssemblies = a.GetReferencedAssemblies();

                for (int i = refAssemblies.Length-1; i >= 0 ; i--)
                {
					// A library already seen anywhere is not pushed again, so it appears only
					// under whichever parent reached it first.
					if (!uniqueAssemblies.Contains(refAssemblies[i].ToString()))
					{
						uniqueAssemblies.Add(refAssemblies[i].ToString());
						Info new_asmInfo = new Info(refAssemblies[i].ToString(), level);
                        assemblies.Push(new_asmInfo);
					}
                }
            }
        
            return refAssemblyInfo;
        }

		// Create sample data.
		static private ArrayList StoreAssemblyReferenceInfo2() 
		{
			ArrayList refAssemblyInfo = new ArrayList(); 

			Info asmInfo = null;
			asmInfo = new Info("A", 0);
			refAssemblyInfo.Add(asmInfo);
			asmInfo = new Info("B", 1);
			refAssemblyInfo.Add(asmInfo);
			asmInfo = new Info("C", 1);
			refAssemblyInfo.Add(asmInfo);
			asmInfo = new Info("E", 2);
			refAssemblyInfo.Add(asmInfo);
			asmInfo = new Info("F", 2);
			refAssemblyInfo.Add(asmInfo);
			asmInfo = new Info("I", 3);
			refAssemblyInfo.Add(asmInfo);
			asmInfo = new Info("J", 3);
			refAssemblyInfo.Add(asmInfo);
			asmInfo = new Info("D", 1);
			refAssemblyInfo.Add(asmInfo);
			asmInfo = new Info("G", 2);
			refAssemblyInfo.Add(asmInfo);
			asmInfo = new Info("H", 2);
			refAssemblyInfo.Add(asmInfo);

			return refAssemblyInfo;
		}
		
		static private void DisplayReferencedAssembliesAsText(string targetAssemblyPath)
		{
			ArrayList refAssemblyInfo = StoreAssemblyReferenceInfo(targetAssemblyPath);

			for (int i = 0; i < refAssemblyInfo.Count; i++) 
			{
				Info asmInfo = (Info) refAssemblyInfo[i];
				// The name is padded to its length plus two per level; for example, "E" at level 2
				// pads to length 5, giving four leading spaces.
				Console.WriteLine(asmInfo.name.PadLeft(asmInfo.name.Length + asmInfo.level*2, ' '));
			}
		}

		static private void SaveReferencedAssembliesAsXML(string targetAssemblyPath, string fileName) 
		{
			ArrayList refAssemblyInfo = StoreAssemblyReferenceInfo(targetAssemblyPath);

			XmlTextWriter writer = new XmlTextWriter(fileName, Encoding.Unicode);
            writer.Formatting = Formatting.Indented;
            writer.WriteStartDocument();
            writer.WriteStartElement("Assemblies");

			// Counts the Assembly elements left open because a deeper entry followed them.
			int levelDifference = 0;
            // The loop stops one short because each step reads the next entry, and the last entry
            // is written after the loop.
            for (int i = 0; i < refAssemblyInfo.Count - 1; i++) 
			{
				Info currInfo = (Info) refAssemblyInfo[i];
				Info nextInfo = (Info) refAssemblyInfo[i + 1];

				if (nextInfo.level == currInfo.level) 
				{
 					writer.WriteStartElement("Assembly");
					writer.WriteAttributeString("Name", currInfo.name);
					writer.WriteEndElement();
				} 
				else if (nextInfo.level > currInfo.level) 
				{
					// The element is left open so that the following deeper entries are written
					// inside it.
					writer.WriteStartElement("Assembly");
					writer.WriteAttributeString("Name", currInfo.name);
				    levelDifference++;
				} 
				else if (nextInfo.level < currInfo.level) 
				{
					writer.WriteStartElement("Assembly");
					writer.WriteAttributeString("Name", currInfo.name);
					writer.WriteEndElement();
					// Closes one open parent per level climbed; in the sample data, J at level 3
					// followed by D at level 1 closes F and C, making D a sibling of C.
					for (int j = 1; j <= currInfo.level - nextInfo.level; j++) 
					{
						writer.WriteEndElement();
						levelDifference--;
					}
				}
			}

			// The list always holds at least the target entry, so this read has an element; with
			// no references, the target is written alone.
			Info lastInfo = (Info) refAssemblyInfo[refAssemblyInfo.Count - 1];
			writer.WriteStartElement("Assembly");
			writer.WriteAttributeString("Name", lastInfo.name);
			writer.WriteEndElement();

            // Closes whatever is still open from the last descent; in the sample data, that is D
            // and then A.
            for (int i = 1; i <= levelDifference; i++)
                writer.WriteEndElement();

			writer.WriteEndElement();
            writer.Close();
		}
	}

	/// <summary>
	/// One entry of the flat list: a display name and its depth, where 0 is the target.
	/// </summary>
	class Info
	{
		public string name;
		public int level;
		public Info(string name, int level) {
			this.name = name;
			this.level = level;
		}
	}
}
