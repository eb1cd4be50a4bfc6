using System;
using Microsoft.VisualBasic;
using System.Data;
using System.IO;
using System.Text;
using System.Security.Cryptography;

namespace COMCRIPTO
{
    public class clsCripto
	{
		private string strChaveCripto;
		public clsCripto() //Nova Classe
		{
			strChaveCripto = "YOUR_ENCRYPTION_KEY";
		}

		public string fctCriptografa(string vstrTextToBeEncrypted)
		{
			
			//******************************************************************
			//##################################################################
			//Criptografa uma palavra ########################################## 
			//##################################################################
			//******************************************************************
			
			//Vetor de inicializacao com 16 bytes
			byte[] bytIV = {121, 241, 10, 1, 132, 74, 11, 39, 255, 91, 45, 78, 14, 211, 22, 62};
            byte[] bytOut;
			
			//Cria o fluxo de dados que sera engajado pela criptografia
            MemoryStream ms = new MemoryStream();
			
            
            //Remove os caracteres Nulos que podem estar contidos na string
			vstrTextToBeEncrypted = fctVerificaCaracteresNulos(vstrTextToBeEncrypted);
			
			//Converte o texto para bytes ASCII
			byte[] bytIn = System.Text.Encoding.ASCII.GetBytes(vstrTextToBeEncrypted.ToCharArray());
			
			//Verifica se a chave tem 32 caracteres se não tiver adiciona anticheio para completar
			int intLen;
			intLen = Strings.Len(strChaveCripto);
			if (intLen >= 32) {
				strChaveCripto = Strings.Left(strChaveCripto, 32);
			} else {
				intLen = Strings.Len(strChaveCripto);
				int intCharCut = 32 - intLen;
				strChaveCripto = strChaveCripto + Strings.StrDup(intCharCut, "X");
			}
			//Converte a chave para bytes
			byte[] bytKey = System.Text.Encoding.ASCII.GetBytes(strChaveCripto.ToCharArray());
            
            //Chama a classe criptografica
            RijndaelManaged RMCrypto = new RijndaelManaged();
			
			try {
				//cria um fluxo para criptografar os dados
				System.Security.Cryptography.CryptoStream cs = new System.Security.Cryptography.CryptoStream(ms, 
					RMCrypto.CreateEncryptor(bytKey, bytIV), 
					System.Security.Cryptography.CryptoStreamMode.Write);
				//Envia os dados para o fluxo, faz a codificação e preenche a memoria de dados
				cs.Write(bytIn, 0, bytIn.Length);
				cs.FlushFinalBlock();
				//Armazena o conteúdo criptografado na matriz de saida do tipo Byte
				bytOut = ms.ToArray();
				
				//Fecha os fluxos
				ms.Close();
				cs.Close();
			} catch (Exception erros) {
				return "MESSAGEM: " + erros.Message + "<br><br> ERRO: " + erros.Source;
			}
			//Converte em String o resultado
            return System.Convert.ToBase64String(bytOut);
		}
		
		public string fctDescriptografa(string vstrStringToBeDecrypted)
		{
			
			//#############################################################################
			//#############################################################################
			//Descriptografa o conteudo da string
			//#############################################################################
			//#############################################################################

			
			//Vetor de inicializacao com 16 bytes
			byte[] bytIV = {121, 241, 10, 1, 132, 74, 11, 39, 255, 91, 45, 78, 14, 211, 22, 62};
            
            RijndaelManaged RMCrypto = new RijndaelManaged();
			
            //Cria o fluxo de dados que sera engajado pela criptografia
            MemoryStream ms = new MemoryStream();
            
            //Convertendo o texto para binario
			byte[] bytInput = System.Convert.FromBase64String(vstrStringToBeDecrypted);
			
			//Verifica se a chave tem 32 caracteres se não tiver adiciona anticheio para completar
			int intLen;
			intLen = Strings.Len(strChaveCripto);
			if (intLen >= 32) {
				strChaveCripto = Strings.Left(strChaveCripto, 32);
			} else {
				intLen = Strings.Len(strChaveCripto);
				int intCharCut = 32 - intLen;
				strChaveCripto = strChaveCripto + Strings.StrDup(intCharCut, "X");
			}
			
			//Converte a chave para bytes
			byte[] bytKey = System.Text.Encoding.ASCII.GetBytes(strChaveCripto.ToCharArray());
			
            //Cria o buffer de saida com o tamanho da entrada + 1
            byte[] bytOutput = new byte[bytInput.Length + 1];
			
            //prepara a criptografia para leitura
            ms = new MemoryStream(bytInput);
			
			//cria o fluxo para descriptografar
			//o fluxo criptografico é aberto sobre a memoria ms
			
			System.Security.Cryptography.CryptoStream cs = new System.Security.Cryptography.CryptoStream(ms, 
				RMCrypto.CreateDecryptor(bytKey, bytIV), 
				System.Security.Cryptography.CryptoStreamMode.Read);
			//Inicia a leitura do fluxo de dados
			cs.Read(bytOutput, 0, bytOutput.Length);
			ms.Close();
			cs.Close();
			
			//Converte em String o resultado e elimina os caracteres Nulos
			return fctVerificaCaracteresNulos(System.Text.Encoding.ASCII.GetString(bytOutput));
		}
		private string fctVerificaCaracteresNulos(string vstrStringWithNulls)
		{
			// #################################################################
			// #################################################################
			// Remove Null Caracteres que podem estar contidos na string
			// #################################################################
			// #################################################################
			
			int verif = 1;
			string fctVerificaCaracteresNulos = vstrStringWithNulls;
			while (verif > 0) {
				verif = Strings.InStr(verif, vstrStringWithNulls, Constants.vbNullChar);
				
				if (verif > 0) {
					fctVerificaCaracteresNulos = Strings.Left(fctVerificaCaracteresNulos, verif - 1) + Strings.Right(fctVerificaCaracteresNulos, Strings.Len(fctVerificaCaracteresNulos) - verif);
				}
				if (verif > fctVerificaCaracteresNulos.Length) {
					break;
				}
			
			}
            return fctVerificaCaracteresNulos;
		}
	}
}
