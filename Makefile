# make test: builds the stand-ins in stubs/, the libraries, tests and examples, and runs the tests.
RUNNER = $(or $(NUGET_PACKAGES),$(HOME)/.nuget/packages)/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
STUBS = stubs/bin/libkernel32.so stubs/bin/libuser32.so stubs/bin/libtwain_32.so stubs/bin/libpb.so
export LD_LIBRARY_PATH := $(CURDIR)/stubs/bin

.PHONY: build test fingerprint-example scan-example

build: $(STUBS)
	dotnet build Normedex.sln

test: build
	timeout 900 xvfb-run -a mono $(RUNNER) tests/bin/Debug/net48/Normedex.Tests.dll -parallel none

fingerprint-example: build
	xvfb-run -a mono examples/FingerPrintExample/bin/Debug/net48/FingerPrintExample.exe

scan-example: build
	xvfb-run -a mono examples/ScanUpload/bin/Debug/net48/ScanUpload.exe $(ARGS)

stubs/bin/libtwain_32.so: stubs/twain_32.c stubs/bin/libkernel32.so
	gcc -shared -fPIC -O2 -o $@ $< -Lstubs/bin -lkernel32 -lm -Wl,-rpath,'$$ORIGIN'

stubs/bin/lib%.so: stubs/%.c
	mkdir -p stubs/bin
	gcc -shared -fPIC -O2 -o $@ $< -lm
