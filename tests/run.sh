#!/usr/bin/env bash
# Builds the program and its tests, then runs the tests under Mono, in a scratch folder that
# holds the program's C:\Taltedex_\Banco folder and settings, under Xvfb when there is no display,
# with the forms' font drawn as the start script draws it (scripts/fonts.conf).
set -e
repo=$(cd "$(dirname "$0")/.." && pwd)
dotnet build "$repo/tests/NFeNFCeBelsaRia.Tests.vbproj" -o "$repo/build/tests" -nologo -v q
for stub in SqlServer UniNFe Conexao; do
  dotnet build "$repo/stubs/$stub/$stub.vbproj" -o "$repo/build/stubs/$stub" -nologo -v q
done
work=$(mktemp -d)
# The stand-ins that the tests start write their process ids into *.pid files there.
trap 'find "$work" -name "*.pid" -exec sh -c "kill \$(cat \"\$1\")" _ {} \; 2>/dev/null; rm -rf "$work"' EXIT
"$repo/scripts/preparar-pasta.sh" "$work"
runner=$(ls "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe)
cd "$work"
export NFE_PASTA_TESTES="$work" NFE_REPOSITORIO="$repo" NFE_STUBS="$repo/build/stubs" HOME="$work/home" MONO_IOMAP=all LANG=pt_BR.UTF-8 FONTCONFIG_FILE="$repo/scripts/fonts.conf"
xvfb=(); [ -n "$DISPLAY" ] || xvfb=(xvfb-run -a -s "-screen 0 1280x1024x24")
set +e
"${xvfb[@]}" mono "$runner" "$repo/build/tests/NFeNFCeBelsaRia.Tests.dll" -noshadow -parallel none -xml "$work/resultado.xml" "$@"
rc=$?
set -e
total=$(grep -o 'total="[0-9]*"' "$work/resultado.xml" | head -1 | tr -dc 0-9)
falhas=$(grep -o 'failed="[0-9]*"' "$work/resultado.xml" | head -1 | tr -dc 0-9)
echo "$((total - falhas)) passed, $falhas failed"
exit $rc
