/*
 * Creates the service form on a multithreaded-apartment main thread and runs the Windows Forms
 * message loop on it until the form closes.
 */
using System;
using System.Windows.Forms;
using Microsoft.WindowsCE.Forms;
using OpenNETCF.Security.Cryptography;

namespace ImapIdleService
{
    static class Program
    {
        [MTAThread]
        static void Main()
        {           
        
            ServiceForm sf = new ServiceForm();
            

            Application.Run(sf);

           
        }

    }
}
