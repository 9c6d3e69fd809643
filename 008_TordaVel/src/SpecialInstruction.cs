/*
 * Pairs an instruction kind with a sequence of convertible arguments. The args setter replaces
 * null with an empty array, so code reading args can enumerate it without a null check.
 */
using System;
using System.Collections.Generic;

namespace TordaVel {
    public class SpecialInstruction {
        public enum SpecialInstructionEnum {
            none
            , skipTargets
            , skipToCode
            , abort

        }

        private IEnumerable<IConvertible> _Args = new IConvertible[] { };
        public SpecialInstruction(SpecialInstructionEnum instruction, IEnumerable<IConvertible> args) {
            this.instruction = instruction;
            // Goes through the property setter, so a null passed to the constructor also becomes
            // empty.
            this.args = args;
        }

        public SpecialInstructionEnum instruction { get; set; }
        public IEnumerable<IConvertible> args {
            get { return _Args; }
            set { _Args = (value == null ? new IConvertible[] { } : value); }
        }
    }
}
