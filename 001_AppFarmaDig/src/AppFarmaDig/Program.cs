using System;
using System.Windows.Forms;
using System.Diagnostics;


namespace AppFarmaDig
{
    static class Program
    {
        /// <summary>
        /// Ponto de entrada principal para o aplicativo.
        /// </summary>
        [STAThread]
        static void Main()
        {
            string appName = Process.GetCurrentProcess().ProcessName; //Nome do Executavel
            if (Process.GetProcessesByName(appName).Length > 1)
                Application.Exit(); // Se já houver uma cópia em Execução então Encerrar o Programa
            else
            {
                Application.EnableVisualStyles();
                Application.SetCompatibleTextRenderingDefault(false);
                Application.Run(new frmPrincipal());
            }

        }
    }

}
