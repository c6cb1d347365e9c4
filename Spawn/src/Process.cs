using System;
using Microsoft.SmallBasic.Library;

namespace Spawn
{
    /// <summary>
    /// This attribute lets Small Basic scripts call the class as Process.
    /// </summary>
    [SmallBasicType]
    public static class Process
    {
        //
        // This will start a process
        //
        public static Primitive Start(Primitive application)
        {
            // Let's make sure everything works
            try
            {
                // Let's return the ID of the process, and release the handle that Start opened
                using (System.Diagnostics.Process started = System.Diagnostics.Process.Start(application))
                    return started.Id;
            }
            catch
            {
                // There is an error, let's return -1
                return -1;
            }
        }     
        //
        // This will stop a process
        //
        public static Primitive Stop(Primitive ID)
        {
            // Let's make sure everything works
            try
            {
                // This will stop the process
                using (System.Diagnostics.Process running = System.Diagnostics.Process.GetProcessById(ID))
                    running.Kill();
                // Let's return boolean
                return "True";
            }
            catch
            {
                // There is an error, let's return boolean
                return "False";
            }
        }                
        //
        // This will get all processes
        //
        public static Primitive GetProcesses()
        {
            // Let's make sure everything works
            try
            {
                // This will get the length of the processes
                System.Diagnostics.Process[] AllProcesses = System.Diagnostics.Process.GetProcesses();
                // Length is the process count when the list is taken; if there are no processes,
                // the result is an empty string.
                int Length = AllProcesses.GetLength(0); 
                // Create 2 arrays
                string[] ID = new string[Length];
                // Name[i] and ID[i] describe the same process at every index.
                string[] Name = new string[Length];
                int i; int j;
                // Let's add all the processes to the arrays
                for (i = 0; i < Length; i++)
                {
                    // The D format writes the ID as plain decimal digits with no separators, so it
                    // reads back as a number.
                    ID[i] = System.String.Format("{0:D}", AllProcesses[i].Id);
                    Name[i] = AllProcesses[i].ProcessName;
                }
                // Let's arange the arrays.
                for (i = 0; i < (Length - 1); i++)
                    for (j = i + 1; j < Length; j++)
                        // Let's do the sorting
                        if (System.String.Compare(Name[j], Name[i]) < 0)
                        {
                            // ID and Name are swapped together so each ID stays paired with its
                            // own name while the names are sorted.
                            String Temp = ID[i];
                            ID[i] = ID[j]; ID[j] = Temp;
                            Temp = Name[i]; Name[i] = Name[j]; Name[j] = Temp;
                        }
                // Create an array and add the processes
                string Data = "";
                // Each pair is written as id=name followed by a semicolon, which is the text form
                // of a Small Basic array keyed by the unique IDs, so processes of the same name all
                // stay: two processes named a and b with IDs 12 and 7 give "12=a;7=b;".
                for (i = 0; i < Length; i++)
                    Data = Data + ID[i] + "=" + Name[i] + ";";
                // This will return the array
                return Data;
            }
            catch
            {
                // This will return an empty value
                return "";
            }
        }                        
    }
}
