/*
 * Two checks of Funcoes and of frmPrincipal's VerificaArquivos. The first pins the string and date
 * helpers to exact outputs, such as CPF and CNPJ check digits, Brazilian number formatting,
 * 1-based Mid, zero-based "|" fields and removal of accents. It also requires that
 * DataTable_JSON_StringBuilder output survives quotes and backslashes when parsed back. The second
 * calls VerificaArquivos through reflection, first on a folder without Atz.exe and then on the
 * program folder where Ambiente put it.
 */
using System.Data;
using System.IO;
using System.Linq;
using AppFarmaDig.BLL;
using Newtonsoft.Json.Linq;
using Xunit;

namespace AppFarmaDig.Tests
{
    public class FuncoesTests
    {
        [Fact]
        public void Funcoes_ValidamFormatamECifram()
        {
            // Changing the last check digit makes a document invalid, and a three-digit string is
            // neither a CPF nor a CNPJ.
            Assert.Equal(new[] { true, false, true, false, false },
                new[] { "529.982.247-25", "529.982.247-24", "11.222.333/0001-81", "11.222.333/0001-80", "123" }.Select(d => d.ValidaCpfCnpj()));
            Assert.True("maria@example.com".ValidaEmail() && !"maria@".ValidaEmail());
            // Traced from the expected string: mode 0 keeps the digit and turns the letter into
            // '\0', mode 1 turns '.' into ',', and mode 2 turns '|' into '\0'.
            Assert.Equal("5\0,\0", new string(new[] { '5'.ValidaTxt(0), 'a'.ValidaTxt(0), '.'.ValidaTxt(1), '|'.ValidaTxt(2) }));
            // "1234.5" gives a thousands dot, a decimal comma and two decimals. Mid(2, 3) starts
            // at the second letter. PosVt(1) takes the second field, and an index past the end
            // gives "". RemoveAcentos also drops the apostrophe.
            Assert.Equal(new[] { "1.234,50", "00042", "ARM", "CIA", "Farmacia Sao Joaos", "b", "", "11222333000181" },
                new[] { "1234.5".FormataVr(), 42.FormataNum(5), "FARMACIA".Mid(2, 3), "FARMACIA".Right(3), "Farmácia São João's".RemoveAcentos(),
                        "a|b|c".PosVt(1), "a|b".PosVt(5), "11.222.333/0001-81".RetMask() });
            // UltDiaMes accounts for leap years. MaiuscMinusc leaves a trailing space. SqlData
            // turns day/month/year into year/month/day.
            Assert.Equal(new[] { "29/02/2024", "31/12/2026", "Farmacia Digital ", "2026/12/16" },
                new[] { Funcoes.UltDiaMes(2, 2024), Funcoes.UltDiaMes(12, 2026), "FARMACIA DIGITAL".MaiuscMinusc(), "16/12/2026".SqlData() });
            // A well-formed date for a day that does not exist is rejected.
            Assert.True(Funcoes.Isdate("28/02/2026") && !Funcoes.Isdate("31/02/2026"));
            Assert.Equal("\u00C2\u00C4", Funcoes.Encripta("AB"));

            var tabela = new DataTable();
            tabela.Columns.Add("Nome");
            tabela.Columns.Add("Pasta");
            tabela.Rows.Add("FARMÁCIA \"CENTRAL\"", "C:\\MelnoTix");
            // Parsing with JArray checks that the embedded quotes and the backslash were escaped
            // correctly.
            var linha = JArray.Parse(Funcoes.DataTable_JSON_StringBuilder(tabela))[0];
            Assert.Equal(new[] { "FARMÁCIA \"CENTRAL\"", "C:\\MelnoTix" }, new[] { (string)linha["Nome"], (string)linha["Pasta"] });
        }

        [Fact]
        public void VerificaArquivos_RecusaSemAtzECriaOCarimbo()
        {
            Ambiente.Isolado(() =>
            {
                using (var amb = new Ambiente())
                using (var dlg = new Dialogos())
                {
                    var form = new frmPrincipal();
                    // Temp has no Atz.exe, since Ambiente copies it only into Pasta.
                    Ambiente.DefineCampo(form, "myPath", amb.Temp);
                    Assert.False((bool)Ambiente.Chama(form, "VerificaArquivos"));
                    // Single also proves that exactly one message was shown.
                    Assert.EndsWith("Atz.exe Não Localizado", dlg.Mensagens.Single());

                    Ambiente.DefineCampo(form, "myPath", Ambiente.Pasta);
                    Assert.True((bool)Ambiente.Chama(form, "VerificaArquivos"));
                    // On success, the first line of UltAtFdig.cfg in Pasta holds
                    // Param.dtUltAtualiz, which Ambiente set.
                    Assert.Equal(File.ReadAllLines(Path.Combine(Ambiente.Pasta, "UltAtFdig.cfg"))[0], Param.dtUltAtualiz);
                }
            });
        }
    }
}
