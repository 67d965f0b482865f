# Builds the recorder and its stand-ins into build/, runs the tests, starts the programs.
OUT := $(CURDIR)/build
XUNIT = $(shell dotnet nuget locals global-packages --list | sed 's/^global-packages: //')xunit.runner.console/2.9.3/tools/net472/xunit.console.exe
PORT ?= 8080
export MONO_IOMAP := all

build:
	$(MAKE) -C stubs/rcdrce OUT=$(OUT)
	dotnet build tests/welrolixbase.Tests.vbproj
	dotnet build stubs/tmail/tmail.vbproj

test: build
	cd $(OUT) && MONO_REGISTRY_PATH=$$(mktemp -d) xvfb-run -a mono $(XUNIT) welrolixbase.Tests.dll -noshadow -noappdomain

run:
	mkdir -p $(OUT)/audio
	cd $(OUT) && mono welrolixbase.exe $(ARGS)

server:
	mkdir -p $(OUT)/sonnet && cp -rn stubs/SonnetServer/data/. $(OUT)/sonnet/
	mono $(OUT)/SonnetServer.exe $(PORT) $(OUT)/sonnet

.PHONY: build test run server
