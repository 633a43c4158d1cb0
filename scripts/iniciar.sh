#!/usr/bin/env bash
# Starts the program as a user runs it: built for net48, run with Mono (MONO_IOMAP=all maps the
# "\" in its paths, LANG gives the pt-BR culture the code assumes), under Xvfb when there is no
# display. It runs in the folder NFE_PASTA (default ~/NFeNFCeBelsaRia), which holds the
# C:\Taltedex_\Banco folder of the database access file, and draws Quicksand for the forms'
# "Microsoft Sans Serif" (scripts/fonts.conf). Before that it starts what the program talks to
# here, unless something already answers on its port:
# - the SQL Server stand-in on 127.0.0.1:1433 (user NFE_SQL_USUARIO, password NFE_SQL_SENHA,
#   data in NFE_PASTA/sql), with the database BelsaRia made from db/schema.sql when missing;
# - the Conexao stand-in on 127.0.0.1:8081 for the program's connection check, since there is
#   no internet here (EnderecoVerificaConexao in the built NFeNFCeBelsaRia.exe.config).
# With no DISPLAY it starts Xvfb on display NFE_TELA (default :55), unless it runs already, and
# leaves it running: Reiniciar (Application.Restart) starts the program again on that display.
set -e
repo=$(cd "$(dirname "$0")/.." && pwd)
pasta=${NFE_PASTA:-$HOME/NFeNFCeBelsaRia}
usuario=${NFE_SQL_USUARIO:-sa}
senha=${NFE_SQL_SENHA:-Senha123}
dotnet build "$repo/src/NFeNFCeBelsaRia.vbproj" -o "$repo/build/app" -nologo -v q
for stub in SqlServer UniNFe Conexao; do
  dotnet build "$repo/stubs/$stub/$stub.vbproj" -o "$repo/build/stubs/$stub" -nologo -v q
done
mkdir -p "$pasta"
"$repo/scripts/preparar-pasta.sh" "$pasta"
cd "$pasta"
atende() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }
if ! atende 1433; then
  [ -f sql/BelsaRia.db ] || mono "$repo/build/stubs/SqlServer/SqlServer.exe" --data sql --create BelsaRia --script "$repo/db/schema.sql"
  nohup mono "$repo/build/stubs/SqlServer/SqlServer.exe" --user "$usuario" --password "$senha" --data sql --log sql.log >/dev/null 2>&1 &
fi
if ! atende 8081; then
  nohup mono "$repo/build/stubs/Conexao/Conexao.exe" 8081 >/dev/null 2>&1 &
fi
sed -i 's#<value>https\?://[^<]*</value>#<value>http://127.0.0.1:8081/</value>#' "$repo/build/app/NFeNFCeBelsaRia.exe.config"
export MONO_IOMAP=all LANG=pt_BR.UTF-8 FONTCONFIG_FILE="$repo/scripts/fonts.conf"
if [ -z "$DISPLAY" ]; then
  export DISPLAY=${NFE_TELA:-:55}
  if [ ! -e "/tmp/.X11-unix/X${DISPLAY#:}" ]; then
    nohup Xvfb "$DISPLAY" -screen 0 1280x1024x24 -nolisten tcp >/dev/null 2>&1 &
    sleep 1
  fi
fi
exec mono "$repo/build/app/NFeNFCeBelsaRia.exe" "$@"
