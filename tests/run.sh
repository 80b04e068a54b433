#!/usr/bin/env bash
# Builds everything, then runs the VB and the C# tests under Mono and Xvfb (the tests start the
# stand-in servers they need). Ends with "N passed, N failed"; fails when a test fails.
cd "$(dirname "$0")/.." || exit 1
dotnet build All.slnx -nologo -v q -clp:ErrorsOnly || exit 1
export MONO_IOMAP=all
passed=0 failed=0
for t in VbTests CsTests; do
    d=tests/$t/bin/Debug
    rm -f "$d/$t.xml"
    xvfb-run -a -s "-screen 0 1280x1024x24" mono "$d/xunit.console.exe" "$d/$t.dll" -noshadow -parallel none -xml "$d/$t.xml"
    p=$(grep -o 'passed="[0-9]*"' "$d/$t.xml" 2>/dev/null | head -1 | tr -dc 0-9)
    f=$(grep -o 'total="[0-9]*"' "$d/$t.xml" 2>/dev/null | head -1 | tr -dc 0-9)
    [ -n "$p" ] || { p=0; f=1; echo "$t: the runner ended without results"; }
    passed=$((passed + p)) failed=$((failed + ${f:-1} - p))
done
echo "$passed passed, $failed failed"
[ "$failed" = 0 ]
