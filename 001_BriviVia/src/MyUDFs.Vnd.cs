using System;
using System.Collections.Generic;
using ExcelDna.Integration;

namespace BriviVia
{
    public static partial class MyUDFs
    {
        [ExcelFunction( Description = "Chuyển số thành chữ tiền Việt Nam")]
        public static string VND(double number)
        {
            // Excel passes worksheet numbers as double; the decimal cast throws OverflowException
            // above about 7.9e28, and nothing here catches it.
            return ConvertToVND((decimal)number);
        }

        private static string ConvertToVND(decimal number)
        {
            // Xử lý số 0 (cả khi phần nguyên bằng 0, như 0,5)
            if (Math.Abs(number) < 1)
                return "Không đồng";

            // Làm tròn số và lấy phần nguyên
            decimal floorValue = Math.Floor(Math.Abs(number));
            // Tested on the whole part only, so 5000.7 still ends in "chẵn"; negatives are read by
            // absolute value and get "âm" in front below.
            bool isExactThousand = floorValue % 1000 == 0; // Kiểm tra phần chẵn nghìn

            // Danh sách đơn vị bội số của 1000
            string[] scaleUnits =
            {
                "", "nghìn", "triệu", "tỷ", "nghìn tỷ", "triệu tỷ", "tỷ tỷ"
            };

            // Từ điển số Việt
            string[] digitWords =
            {
                "không", "một", "hai", "ba", "bốn", "năm", "sáu", "bảy", "tám", "chín"
            };

            // Chia số thành các nhóm ba chữ số
            var triples = new List<Tuple<int, int>>();

            decimal temp = floorValue;
            int idx = 0;
            while (temp > 0)
            {
                // Groups are taken lowest first with their scale index, e.g. 1002000 gives (0,0)
                // skipped, (1,2), (2,1); all-zero groups are never stored.
                int group = Convert.ToInt32(temp % 1000);
                if (group > 0)
                    triples.Add(Tuple.Create(idx, group));
                // Only seven scale words exist, so a value reaching 10^21 or more gives idx 7 and
                // scaleUnits[i] throws.
                temp = Math.Floor(temp / 1000);
                idx++;
            }

            // Lấy chỉ số nhóm cao nhất
            int maxIdx = triples[triples.Count - 1].Item1;

            // Chuyển từng nhóm sang chữ
            var parts = new List<string>();
            // Walks from the highest group down so the words read left to right.
            for (int k = triples.Count - 1; k >= 0; k--)
            {
                int i = triples[k].Item1; // Chỉ số đơn vị
                int g = triples[k].Item2; // Nhóm ba chữ số
                bool isHigh = (i == maxIdx); // Là nhóm cao nhất
                // Every group except the leading one says its hundreds, e.g. 1005 reads "một
                // nghìn, không trăm, lẻ năm".
                string text = ConvertThreeDigits(g, digitWords, !isHigh);
                if (scaleUnits[i] != "")
                    parts.Add(text + " " + scaleUnits[i]);
                else
                    parts.Add(text);
            }

            // Ghép các phần và thêm "đồng"
            string resultStr = string.Join(", ", parts) + " đồng";

            // Thêm "chẵn" nếu là số chẵn nghìn
            if (isExactThousand)
                resultStr += " chẵn";

            if (number < 0)
                resultStr = "âm " + resultStr;

            // In hoa chữ cái đầu tiên
            resultStr = char.ToUpper(resultStr[0]) + resultStr.Substring(1);

            // Làm sạch khoảng trắng dư
            return resultStr.Replace("  ", " ").Trim();
        }

        // Chuyển nhóm 3 chữ số sang chữ
        private static string ConvertThreeDigits(int n, string[] digitWords, bool forceKhongTram = false)
        {

            // n is expected in 0..999; h, t and d are its hundreds, tens and units digits.
            int h = n / 100;
            int t = (n / 10) % 10;
            int d = n % 10;

            var resultParts = new List<string>();

            if (h > 0)
                resultParts.Add(digitWords[h] + " trăm");
            else if (forceKhongTram)
            {
                // An empty group adds nothing, though zero groups are never passed here.
                if (t > 0 || d > 0)
                    resultParts.Add("không trăm");
            }

            if (t > 1)
            {
                string part = digitWords[t] + " mươi";
                // From twenty up, a unit 1 reads "mốt" and 5 reads "lăm", e.g. 21 is "hai mươi
                // mốt", 25 is "hai mươi lăm".
                if (d == 1)
                    part += " mốt";
                else if (d == 5)
                    part += " lăm";
                else if (d > 0)
                    part += " " + digitWords[d];
                resultParts.Add(part);
            }
            else if (t == 1)
            {
                // Ten to nineteen use "mười" and keep "một" for 11, e.g. 15 is "mười lăm".
                string part = "mười";
                if (d == 5)
                    part += " lăm";
                else if (d > 0)
                    part += " " + digitWords[d];
                resultParts.Add(part);
            }
            else if (d > 0)
            {
                // A lone unit after a spoken hundred takes "lẻ", e.g. 105 is "một trăm lẻ năm";
                // alone, 5 is just "năm".
                if (h > 0 || forceKhongTram)
                    resultParts.Add("lẻ " + digitWords[d]);
                else
                    resultParts.Add(digitWords[d]);
            }

            // Ghép phần và xử lý đặc biệt cho "không trăm"
            if (resultParts.Count >= 2 && resultParts[0] == "không trăm")
                return string.Join(", ", resultParts);
            // A leading "không trăm" part is joined with commas instead, e.g. "không trăm, lẻ
            // năm".
            return string.Join(" ", resultParts);
        }
    }
}
