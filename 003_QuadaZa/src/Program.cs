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
			// Arguments are positional and passed to GetCBG in the same order; any count but
			// fifteen is rejected.
			if (args.Length == 15) {
				String strCBG = args[0];
				String strAbstract = args[1];
				String strFieldValue = args[2];
				String strCoGCode = args[3];
				String strCoG2Code = args[4];
				String strEventCode = args[5];
				String strEvent2Code = args[6];
				String strESV1Code = args[7];
				String strESV2Code = args[8];
				String strESV3Code = args[9];
				String strESV4Code = args[10];
				String strESV5Code = args[11];
				String strCountry = args[12];				
				String strGroup = args[13];
				String strRCL3 = args[14];
				sReturn = oGroup.GetCBG (strCBG, strAbstract, strFieldValue, strCoGCode, strCoG2Code, strEventCode, strEvent2Code, strESV1Code, strESV2Code, strESV3Code, strESV4Code, strESV5Code, strCountry, strGroup, strRCL3);
			} else {
				sReturn = "Invalid Parameters";
			}

            Console.WriteLine(sReturn);
            // Exit code is always 0, even for invalid parameters; callers must check the printed
            // text.
            Environment.Exit(0);

            
        }

	}

}
