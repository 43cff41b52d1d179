 /*
  * Static checks for form text: blank after trimming, or parsable as an int.
  */
 using System;
 
 
 
 class UtilValidaCampo
 {
     public static bool CampoEstaVazio(String Campo)
     {
       return String.IsNullOrEmpty(Campo.Trim());
     }

     public static bool CampoEhNumerico(String Campo)
     {
        return int.TryParse(Campo, out _);
     }
 }
