#!/usr/bin/env bash
# プログラムをビルドして起動する。Excel の代わりに stubs/ の代役 (ExcelStandIn) をプログラムの横に置く。
# 画面の無い環境では Xvfb の中で起動する。課題ファイルはリポジトリ直下の Data/<コースのアセンブリ名>/ に置く。
set -e
cd "$(dirname "$0")"
dotnet build -c Release Zalrovan.Mos.Excel2019.slnx -v q -nologo
bin=src/Zalrovan.Mos.Excel2019/bin/Release/net48
cp stubs/bin/Release/net48/ExcelStandIn.dll stubs/bin/Release/net48/EPPlus.dll "$bin/"
mkdir -p Data && ln -sfn "$PWD/Data" "$bin/Data"
# Mono ではほかの mono プロセスの名前が実行ファイル名になるので、二重起動の確認が効くよう
# プログラムと同じ名前の mono で起動する (動作中のものは上書きできないので、同じなら写さない)
mono_bin="$(readlink -f "$(command -v mono)")"
cmp -s "$mono_bin" "$bin/ZalrovanMosExcel2019" || cp "$mono_bin" "$bin/ZalrovanMosExcel2019"
export MONO_IOMAP=all
if [ -z "$DISPLAY" ]; then run="xvfb-run -a"; else run=""; fi
exec $run "$bin/ZalrovanMosExcel2019" "$bin/ZalrovanMosExcel2019.exe" "$@"
