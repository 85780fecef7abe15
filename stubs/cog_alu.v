// stand-in for the design's cog_alu.v: build copies it as it is
