/*
 * Command-line entry point that takes fifteen positional arguments, passes them in the same order
 * to NORLARELGroup.GetCBG, prints the returned text to standard output and exits.
 */
using System;
using WindowsApplication1.NORLARELGroup; 

namespace QuadaZa
{
    class Program  
    {
        public static void Main(string[] args) 
        {
            var oGroup = new NORLARELGroup();

            var sReturn = "";
			// Only exactly fifteen arguments are accepted, and each one's meaning comes from its
			// position; any other count prints the error text.
			if (args.Length == 15) {
				String strPatientType = args[0];
				String strAdmissionDate = args[1];
				String strDischargeDate = args[2];
				String strBirthDate = args[3];
				String strBirthWeight = args[4];
				String strSex = args[5];
				String strDischargeStatus = args[6];
				String strDiagnoses = args[7];
				String strProcedures = args[8];
				String strAdl = args[9];
				String strAdl2 = args[10];
				String strSpecialProcedure = args[11];
				String strSpecialProsthesis = args[12];				
				String strSpecialInvestigation = args[13];
				String strSpecialDrug = args[14];
				sReturn = oGroup.GetCBG (strPatientType, strAdmissionDate, strDischargeDate, strBirthDate, strBirthWeight, strSex, strDischargeStatus, strDiagnoses, strProcedures, strAdl, strAdl2, strSpecialProcedure, strSpecialProsthesis, strSpecialInvestigation, strSpecialDrug);
			} else {
				sReturn = "Invalid Parameters";
			}

            Console.WriteLine(sReturn);
            // The exit code is zero on both paths, so callers must read the printed text to tell a
            // result from an error.
            Environment.Exit(0);

            
        }

	}

}
