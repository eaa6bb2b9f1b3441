/*
 * Finds which Maya versions from 2012 to 2017 have a setup key under the local machine registry,
 * checking the 32-bit and 64-bit registry views separately. It then makes sure each matching
 * Maya.env in the user's Documents\maya folder has a PYTHONPATH line for the CheckMate tools
 * folder. The registry pass fills a twelve-slot flag array, and the second pass walks it alongside
 * a parallel array of folder names. Failures are written to standard error and set exit code 1.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Microsoft.Win32;


namespace PostInstaller
{
    class Program
    {
        private static void Main(string[] args)
        {
            try
            {
                string[] subKeys = new string[]
			    {	        
					@"SOFTWARE\Autodesk\Maya\2017\Setup\InstallPath",
					@"SOFTWARE\Autodesk\Maya\2016\Setup\InstallPath",
                    @"SOFTWARE\Autodesk\Maya\2015\Setup\InstallPath",
                    @"SOFTWARE\Autodesk\Maya\2014\Setup\InstallPath",
                    @"SOFTWARE\Autodesk\Maya\2013\Setup\InstallPath",
					@"SOFTWARE\Autodesk\Maya\2012\Setup\InstallPath",
			    };

                List<string> mayaLocation = new List<string>();
                // Slots 0 to 5 flag versions found in the 32-bit view, in subKeys order, and slots
                // 6 to 11 flag the same versions found in the 64-bit view.
                bool[] mayaInstalled = new bool[12];
                // Indexed like mayaInstalled. For example, slot 8 is 2015 found in the 64-bit view
                // and maps to the 2015-x64 folder, while slot 6 maps to plain 2017.
                string[] mayaFolderName = new string[]
			    {	        
					"2017",
					"2016",
                    "2015",
                    "2014",
                    "2013",
					"2012",
                    "2017",
					"2016",
                    "2015-x64",
                    "2014-x64",
                    "2013-x64",
					"2012-x64",
			    };
                
                int c = 0;

                foreach (string subKey in subKeys)
                {
                    // OpenSubKey returns null when the version key is absent, and a using block
                    // accepts null, so only the null check below decides whether the slot is
                    // flagged.
                    RegistryKey key32 = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32).OpenSubKey(subKey);
                    using (key32)
                    {
                        if (key32 != null)
                        {
                            mayaInstalled[c] = true;
                            Console.WriteLine(key32.GetValue("MAYA_INSTALL_LOCATION"));
                            mayaLocation.Add((string)key32.GetValue("MAYA_INSTALL_LOCATION"));
                        }
                    }
                    RegistryKey key64 = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64).OpenSubKey(subKey);
                    using (key64)
                    {
                        if (key64 != null)
                        {
                            // The 64-bit view's slots follow the 32-bit view's. Adding a version
                            // means growing both arrays together.
                            mayaInstalled[c + subKeys.Length] = true;
                            Console.WriteLine(key64.GetValue("MAYA_INSTALL_LOCATION"));
                            mayaLocation.Add((string)key64.GetValue("MAYA_INSTALL_LOCATION"));
                        }
                    }
                    c++;
                    if (c == subKeys.Length) break;
                }
                string pyLocation = Environment.GetFolderPath(Environment.SpecialFolder.Personal) + @"\maya\Welviro\CheckMate Tools For Maya";
                // c is reset so that it again tracks the slot index, now across all twelve slots.
                c = 0;
                foreach (bool maya in mayaInstalled)
                {
                    Console.WriteLine(maya.ToString());
                    try
                    {
                    // If 2017 is found in both views, slots 0 and 6 both name the 2017 folder. The
                    // first pass writes the line, and the second finds it and adds nothing.
                    if (maya){
                        string envLocation = Environment.GetFolderPath(Environment.SpecialFolder.Personal) + @"\maya\" + mayaFolderName[c] + @"\Maya.env";
                        
                        bool pyExist = false;
                        if (File.Exists(envLocation))
                        {
                            using (StreamReader sr = File.OpenText(envLocation))
                            {
                                string s = "";
                                while ((s = sr.ReadLine()) != null)
                                {
                                    // Only an exact whole-line match counts. A PYTHONPATH line
                                    // with other spacing or extra paths leaves pyExist false, so
                                    // another line is appended.
                                    if (s == "PYTHONPATH = "+pyLocation)
                                    {
                                        pyExist = true;
                                    }
                                }
                            }
                        }
                        Console.WriteLine(envLocation);
                        
                    if (!pyExist)
                    {
                        // This text is added only once to the file.
                        if (!File.Exists(envLocation))
                        {
                            // CreateText needs the version folder to exist already. If it is
                            // missing, the exception is reported and the later versions are
                            // still handled.
                            using (StreamWriter CreateFile = File.CreateText(envLocation))
                            {
                                CreateFile.WriteLine("PYTHONPATH = "+pyLocation);
                            }
                        }
                        else
                        {
                            using (StreamWriter AppendFile = File.AppendText(envLocation))
                            {
                                AppendFile.WriteLine("PYTHONPATH = "+pyLocation);
                            }
                        }
                    }
                    }
                    }
                    catch (Exception e)
                    {
                        // A failure for one slot is reported, and the loop moves on to the next
                        // slot with c still advanced below.
                        Console.Error.WriteLine(e.Message);
                        Environment.ExitCode = 1;
                    }
                    
                        c++;
                }   
            }
            catch (Exception e)
            {
                // An error in the registry pass lands here and skips the whole Maya.env pass.
                Console.Error.WriteLine(e.Message);
                Environment.ExitCode = 1;
            }
        }
    }
}
